' Runs a bulk auto-dial campaign from a form: it loads target numbers through the database logger
' into a grid, then on Start creates worker call managers that each take targets from one shared
' queue and dial them. For each call a worker stores an answer state and a DTMF capture state
' keyed by its manager, and the status and tone event handlers find those states by the event's
' sender. An answered call plays the chosen audio file, keys pressed are collected until a silence
' timeout, and the result is written to the target and the database. Stop and form closing detach
' the workers and drop their states, while filter and audio path edits are saved through the
' settings callback.
Imports System.Collections.Concurrent
Imports System.IO

Public Class BulkCallForm
    Private ReadOnly _callManager As CallManager
    Private ReadOnly _databaseLogger As DatabaseLogger
    Private ReadOnly _settings As SoftPhoneSettings
    Private ReadOnly _saveSettings As Action
    ''' <summary>
    ''' Last list loaded for the grid; pending targets at Start reuse these objects by Id.
    ''' </summary>
    Private _targets As List(Of AutoDialTarget)
    Private _showOnesOnly As Boolean
    Private _isRunning As Boolean
    ''' <summary>
    ''' A new list is assigned at each Start, and that Start compares its own list with this field
    ''' once its workers end.
    ''' </summary>
    Private _workerManagers As List(Of CallManager)
    ''' <summary>
    ''' An entry lives for one call only: DialTargetAsync sets it before dialing and ClearStates
    ''' removes it, so a lookup that finds nothing means the manager has no tracked call.
    ''' </summary>
    Private ReadOnly _answerStates As New Dictionary(Of CallManager, AnswerState)
    Private ReadOnly _dtmfStates As New Dictionary(Of CallManager, DtmfCaptureState)

    Private Class AnswerState
        Public Property Tcs As TaskCompletionSource(Of Boolean)
    End Class

    ''' <summary>
    ''' Buffer grows with each tone received; LastReceivedUtc stays null until the first tone
    ''' arrives.
    ''' </summary>
    Private Class DtmfCaptureState
        Public Property Buffer As String
        Public Property LastReceivedUtc As DateTime?
    End Class

    Public Sub New()
        InitializeComponent()

        ' All three filter boxes share FilterChanged, which saves all three values together.
        AddHandler btnBrowse.Click, AddressOf btnBrowse_Click
        AddHandler btnStart.Click, AddressOf btnStart_Click
        AddHandler btnStop.Click, AddressOf btnStop_Click
        AddHandler btnReload.Click, AddressOf btnReload_Click
        AddHandler btnShowOnes.Click, AddressOf btnShowOnes_Click
        AddHandler txtPassword.TextChanged, AddressOf PasswordChanged
        AddHandler txtFilterUser.TextChanged, AddressOf FilterChanged
        AddHandler txtFilterActivity.TextChanged, AddressOf FilterChanged
        AddHandler txtFilterNoeFaaliat.TextChanged, AddressOf FilterChanged
    End Sub

    Public Sub New(callManager As CallManager, databaseLogger As DatabaseLogger, settings As SoftPhoneSettings, saveSettings As Action)
        Me.New()
        _callManager = callManager
        _databaseLogger = databaseLogger
        _saveSettings = saveSettings

        ' The boxes are filled before _settings is set, so the TextChanged each one raises saves
        ' nothing and cannot overwrite the stored filters still to be read with empty boxes.
        txtAudioFile.Text = settings?.AutoDialMessagePath
        txtFilterActivity.Text = settings?.AutoDialActivityFilter
        txtFilterNoeFaaliat.Text = settings?.AutoDialNoeFaaliatFilter
        txtFilterUser.Text = settings?.AutoDialUserFilter
        _settings = settings

        ' The handlers act only for a manager that has a state stored under it; for any other
        ' sender they return at once.
        If _callManager IsNot Nothing Then
            AddHandler _callManager.CallStatusChanged, AddressOf CallManager_CallStatusChanged
            AddHandler _callManager.DtmfReceived, AddressOf CallManager_DtmfReceived
        End If
    End Sub

    Private Sub LoadTargets()
        ' Filters are read from the settings, which FilterChanged keeps equal to the trimmed box
        ' text.
        _targets = _databaseLogger.GetAutoDialTargets(_settings.AutoDialUserFilter, _settings.AutoDialActivityFilter, _settings.AutoDialNoeFaaliatFilter)
        ApplyTargetFilter()
    End Sub

    Private Sub ApplyTargetFilter()
        If _targets Is Nothing Then
            Return
        End If

        ' Clearing the source first makes the grid rebind even when the same list instance is
        ' assigned again.
        dgvTargets.DataSource = Nothing
        Dim view = _targets
        If _showOnesOnly Then
            ' The filtered view holds the same target objects, so DtmfValue written during a call
            ' shows in either view.
            view = _targets.Where(Function(t) t.DtmfValue = "1").ToList()
        End If
        dgvTargets.DataSource = view
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog()
            dialog.Filter = "فایل WAV (*.wav)|*.wav|همه فایل‌ها (*.*)|*.*"
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                txtAudioFile.Text = dialog.FileName
                ' The path is saved right away, not only when a run starts.
                UpdateAutoDialPath(txtAudioFile.Text)
            End If
        End Using
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs)
        ' Workers see the cleared flag only between targets; CleanupWorkers also disables them so
        ' their loops stop taking work.
        _isRunning = False
        If _callManager IsNot Nothing Then
            _callManager.StopAudioFilePlayback()
            _callManager.Hangup()
        End If
        CleanupWorkers()
        btnStart.Enabled = True
        btnStop.Enabled = False
    End Sub

    Private Sub btnReload_Click(sender As Object, e As EventArgs)
        LoadTargets()
    End Sub

    Private Sub btnShowOnes_Click(sender As Object, e As EventArgs)
        _showOnesOnly = Not _showOnesOnly
        btnShowOnes.Text = If(_showOnesOnly, "نمایش همه", "نمایش ۱ها")
        ApplyTargetFilter()
    End Sub

    Private Sub PasswordChanged(sender As Object, e As EventArgs)
        ' Only the user filter box and its label depend on this match; the other two filter boxes
        ' stay visible.
        Dim showFilter As Boolean = txtPassword.Text = "YOUR_FILTER_PASSWORD"
        txtFilterUser.Visible = showFilter
        If lblFilterUser IsNot Nothing Then
            lblFilterUser.Visible = showFilter
        End If
    End Sub

    Private Sub FilterChanged(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            Return
        End If

        _settings.AutoDialUserFilter = txtFilterUser.Text.Trim()
        _settings.AutoDialActivityFilter = txtFilterActivity.Text.Trim()
        _settings.AutoDialNoeFaaliatFilter = txtFilterNoeFaaliat.Text.Trim()
        _saveSettings?.Invoke()
    End Sub

    Private Sub CallManager_CallStatusChanged(sender As Object, status As String)
        Dim manager = TryCast(sender, CallManager)
        If manager Is Nothing Then
            Return
        End If

        ' Matching is by lowercase substring, so "Call Answered" completes the task with True, the
        ' failure texts complete it with False, and any other status leaves it pending.
        Dim normalized As String = status.ToLowerInvariant()
        Dim state As AnswerState = Nothing
        SyncLock _answerStates
            _answerStates.TryGetValue(manager, state)
        End SyncLock

        ' A finished task is left alone, so a later status such as the hang-up after an answered
        ' call cannot change its result.
        If state Is Nothing OrElse state.Tcs.Task.IsCompleted Then
            Return
        End If

        If normalized.Contains("call answered") OrElse normalized.Contains("call connected") Then
            state.Tcs.TrySetResult(True)
        ElseIf normalized.Contains("call failed") OrElse normalized.Contains("call hung up") OrElse normalized.Contains("rejected") Then
            state.Tcs.TrySetResult(False)
        End If
    End Sub

    Private Sub CallManager_DtmfReceived(sender As Object, tone As String)
        Dim manager = TryCast(sender, CallManager)
        If manager Is Nothing Then
            Return
        End If

        Dim state As DtmfCaptureState = Nothing
        SyncLock _dtmfStates
            _dtmfStates.TryGetValue(manager, state)
        End SyncLock

        If state Is Nothing Then
            Return
        End If

        If String.IsNullOrWhiteSpace(tone) Then
            Return
        End If

        ' Tones are appended in arrival order, so "1" then "2" gives "12", and the time of the
        ' latest tone drives the silence timeout in DialTargetAsync.
        state.Buffer &= tone
        state.LastReceivedUtc = DateTime.UtcNow
    End Sub

    Private Sub UpdateAutoDialPath(path As String)
        If _settings Is Nothing Then
            Return
        End If

        _settings.AutoDialMessagePath = path
        _saveSettings?.Invoke()
    End Sub

    ''' <summary>
    ''' Normalizes a stored number and prefixes "9". For "9121234567": no "21" prefix, ten digits
    ''' not starting with "0" gain a "0", CrrectMobile keeps "09121234567", giving "909121234567".
    ''' For "2188776655": "21" is stripped, the eight digits stay as they are, giving "988776655".
    ''' </summary>
    Private Function Tellcontrol(strMobile As String) As String
        If String.IsNullOrWhiteSpace(strMobile) Then
            Return String.Empty
        End If

        strMobile = strMobile.Trim()
        If Mid(strMobile, 1, 2) = "21" Then
            strMobile = Mid(strMobile, 3)
        ElseIf Mid(strMobile, 1, 3) = "021" Then
            strMobile = Mid(strMobile, 4)
        End If

        ' A twelve-digit value already starting "90" loses its leading "9", so "909121234567"
        ' returns unchanged instead of gaining a second prefix.
        If strMobile.Length = 12 AndAlso strMobile.Substring(0, 2) = "90" Then
            strMobile = Mid(strMobile, 2)
        End If

        If Mid(strMobile, 1, 1) <> "0" AndAlso strMobile.Length > 8 Then
            strMobile = "0" + strMobile
        End If

        strMobile = "9" + CrrectMobile(strMobile)
        Return strMobile
    End Function

    ''' <summary>
    ''' Rewrites country-code forms to a leading "0". For "0989121234567", "098" is replaced by "0",
    ''' giving "09121234567"; an eight-digit value without a leading zero is kept as is.
    ''' </summary>
    Private Function CrrectMobile(strMobile As String) As String
        If String.IsNullOrWhiteSpace(strMobile) Then
            Return String.Empty
        End If

        If Mid(strMobile, 1, 1) <> "0" Then
            If Mid(strMobile, 1, 1) = "9" Then
                strMobile = "0" + strMobile
            End If
        End If

        If Mid(strMobile, 1, 4) = "0098" Then
            strMobile = "0" + Mid(strMobile, 5)
        End If

        If Mid(strMobile, 1, 3) = "098" Then
            strMobile = "0" + Mid(strMobile, 4)
        End If

        If Mid(strMobile, 1, 2) = "98" Then
            strMobile = "0" + Mid(strMobile, 3)
        End If

        If Mid(strMobile, 1, 1) <> "0" Then
            If strMobile.Length <> 8 Then
                strMobile = "0" + strMobile
            End If
        End If

        Return strMobile
    End Function

    ''' <summary>
    ''' Removing both entries makes later events from this manager fall through in the handlers.
    ''' </summary>
    Private Sub ClearStates(manager As CallManager)
        SyncLock _answerStates
            If _answerStates.ContainsKey(manager) Then
                _answerStates.Remove(manager)
            End If
        End SyncLock
        SyncLock _dtmfStates
            If _dtmfStates.ContainsKey(manager) Then
                _dtmfStates.Remove(manager)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Handlers are removed and each worker is disabled, so its loop exits after its current
    ''' target; the list is cleared in place, which also empties the list a running Start holds.
    ''' </summary>
    Private Sub CleanupWorkers()
        If _workerManagers Is Nothing Then
            Return
        End If

        For Each manager In _workerManagers
            RemoveHandler manager.CallStatusChanged, AddressOf CallManager_CallStatusChanged
            RemoveHandler manager.DtmfReceived, AddressOf CallManager_DtmfReceived
            manager.SetEnabled(False)
            ClearStates(manager)
        Next
        _workerManagers.Clear()
    End Sub

    ''' <summary>
    ''' Each worker gets its own local SIP port above the configured one: with base 5060 and three
    ''' workers, they use 5061, 5062 and 5063. The filter settings are not copied, as workers only
    ''' dial.
    ''' </summary>
    Private Function CreateSettingsForWorker(offset As Integer) As SoftPhoneSettings
        Return New SoftPhoneSettings() With {
            .SipServerIp = _settings.SipServerIp,
            .SipServerPort = _settings.SipServerPort,
            .SipUsername = _settings.SipUsername,
            .SipPassword = _settings.SipPassword,
            .SipLocalPort = _settings.SipLocalPort + offset + 1,
            .DatabaseServer = _settings.DatabaseServer,
            .DatabaseName = _settings.DatabaseName,
            .DatabaseUser = _settings.DatabaseUser,
            .DatabasePassword = _settings.DatabasePassword,
            .RecordingRoot = _settings.RecordingRoot,
            .IncomingRingTonePath = _settings.IncomingRingTonePath,
            .AutoDialMessagePath = _settings.AutoDialMessagePath
        }
    End Function

    ''' <summary>
    ''' The shared manager comes from outside the form, so its handlers are removed here so that it
    ''' does not keep calling into a closed form.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _isRunning = False
        If _callManager IsNot Nothing Then
            _callManager.StopAudioFilePlayback()
            RemoveHandler _callManager.CallStatusChanged, AddressOf CallManager_CallStatusChanged
            RemoveHandler _callManager.DtmfReceived, AddressOf CallManager_DtmfReceived
        End If
        CleanupWorkers()
        MyBase.OnFormClosing(e)
    End Sub

    Public Async Sub btnStart_Click(sender As Object, e As EventArgs)
        If _isRunning Then
            Return
        End If

        If _settings Is Nothing OrElse _databaseLogger Is Nothing Then
            MessageBox.Show("فرم به‌درستی مقداردهی نشده است.", "تماس گروهی", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim audioPath As String = txtAudioFile.Text.Trim()
        If String.IsNullOrWhiteSpace(audioPath) OrElse Not File.Exists(audioPath) Then
            MessageBox.Show("فایل صوتی پیدا نشد.", "تماس گروهی", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        UpdateAutoDialPath(audioPath)

        Dim testNumber As String = txtTestCallNumber.Text.Trim()
        Dim isTestCall As Boolean = Not String.IsNullOrWhiteSpace(testNumber)
        If Not isTestCall Then
            LoadTargets()
        End If

        _isRunning = True
        btnStart.Enabled = False
        btnStop.Enabled = True

        Dim parallelism As Integer
        ' A blank, non-numeric, zero or negative value falls back to one worker.
        If Not Integer.TryParse(txtConcurrency.Text.Trim(), parallelism) OrElse parallelism <= 0 Then
            parallelism = 1
        End If

        If isTestCall Then
            parallelism = 1
        End If

        Dim pendingTargets As List(Of AutoDialTarget)
        If isTestCall Then
            pendingTargets = New List(Of AutoDialTarget) From {
                New AutoDialTarget With {
                    .Id = 0,
                    .PhoneNumber = testNumber
                }
            }
        Else
            ' Each pending target is the grid's own object where the grid shows it, so the digits
            ' stored on it appear when the grid is refreshed.
            Dim targetsCollection = _databaseLogger.GetAutoDialTargetsPending(_settings.AutoDialUserFilter, _settings.AutoDialActivityFilter, _settings.AutoDialNoeFaaliatFilter).
                Select(Function(t) If(_targets?.FirstOrDefault(Function(g) g.Id = t.Id), t))
            ' With the "ones" view active, only targets whose stored DtmfValue is "1" are dialed
            ' again.
            pendingTargets = If(_showOnesOnly, targetsCollection.Where(Function(t) t.DtmfValue = "1").ToList(), targetsCollection.ToList())
        End If

        If pendingTargets.Count = 0 Then
            MessageBox.Show("موردی برای تماس پیدا نشد.", "تماس گروهی", MessageBoxButtons.OK, MessageBoxIcon.Information)
            _isRunning = False
            btnStart.Enabled = True
            btnStop.Enabled = False
            Return
        End If

        ' All workers share one queue, so each target is dequeued and dialed by at most one worker
        ' per run.
        Dim queue As New ConcurrentQueue(Of AutoDialTarget)(pendingTargets)
        Dim runWorkers As New List(Of CallManager)()
        _workerManagers = runWorkers
        Dim workerTasks As New List(Of Task)()

        ' Worker i uses CreateSettingsForWorker(i), giving it a distinct local port.
        For i = 0 To parallelism - 1
            Dim settings As SoftPhoneSettings = CreateSettingsForWorker(i)
            Dim worker As New CallManager(New RecordingManager(settings.RecordingRoot), _databaseLogger)
            worker.Initialize(settings)
            AddHandler worker.CallStatusChanged, AddressOf CallManager_CallStatusChanged
            AddHandler worker.DtmfReceived, AddressOf CallManager_DtmfReceived
            _workerManagers.Add(worker)
            workerTasks.Add(Task.Run(Function() WorkerLoopAsync(worker, queue, audioPath)))
        Next

        ' This await was started from the click handler, so the code after it resumes on the UI
        ' thread and may touch the buttons.
        Await Task.WhenAll(workerTasks)

        ' After Stop and a new Start, the workers, flag and buttons belong to the newer run.
        If _workerManagers IsNot runWorkers Then
            Return
        End If
        CleanupWorkers()
        _isRunning = False
        btnStart.Enabled = True
        btnStop.Enabled = False
    End Sub

    Private Async Function WorkerLoopAsync(manager As CallManager, queue As ConcurrentQueue(Of AutoDialTarget), audioPath As String) As Task
        ' A worker that fails to register within 8000 ms leaves without dequeuing, so the
        ' remaining workers take its share; if none register, the run ends with nothing dialed.
        Dim isRegistered As Boolean = Await manager.WaitForRegistrationAsync(8000)
        If Not isRegistered Then
            Return
        End If

        ' The running flag is checked only between targets, so a call already in progress runs to
        ' its own end. A worker that Stop disabled takes no more targets, even once a new run has
        ' set the flag again.
        While _isRunning AndAlso manager.IsEnabled
            Dim target As AutoDialTarget = Nothing
            If Not queue.TryDequeue(target) Then
                Exit While
            End If

            Await DialTargetAsync(manager, target, audioPath)
        End While
    End Function

    Private Async Function DialTargetAsync(manager As CallManager, target As AutoDialTarget, audioPath As String) As Task
        Dim answerState As New AnswerState() With {
            .Tcs = New TaskCompletionSource(Of Boolean)()
        }

        Dim captureState As New DtmfCaptureState() With {
            .Buffer = String.Empty
        }

        ' States are stored before dialing so that status and tone events raised during DialAsync
        ' are already caught.
        SyncLock _answerStates
            _answerStates(manager) = answerState
        End SyncLock
        SyncLock _dtmfStates
            _dtmfStates(manager) = captureState
        End SyncLock

        ' The test call uses Id 0, so it never writes to the database; a real target's last call
        ' time is recorded even if its number then normalizes to empty.
        If target.Id > 0 Then
            _databaseLogger.UpdateAutoDialLastCall(target.Id, DateTime.Now)
        End If

        Dim phone As String = Tellcontrol(target.PhoneNumber)
        If String.IsNullOrWhiteSpace(phone) Then
            ClearStates(manager)
            Return
        End If

        Await manager.DialAsync(phone)

        ' An unanswered call gives up after 30 seconds.
        Dim finished = Await Task.WhenAny(answerState.Tcs.Task, Task.Delay(30000))

        ' Both a timeout and a False result hang up without playing the audio.
        If finished IsNot answerState.Tcs.Task OrElse Not answerState.Tcs.Task.Result Then
            manager.Hangup()
            ClearStates(manager)
            Return
        End If

        ' Playback runs alongside the capture loop, so keys pressed while the message plays are
        ' recorded.
        Dim playbackTask = manager.PlayAudioFileAsync(audioPath)

        Dim maxCaptureMs As Integer = 120000
        Dim dtmfTimeoutMs As Integer = 8000
        Dim elapsedMs As Integer = 0
        ' Elapsed time counts only the 250 ms steps, so capture stops after at most 480 steps.
        ' Once a tone has arrived, 8000 ms of silence ends it early: a key pressed at 3 seconds
        ' with nothing after it ends capture near 11 seconds.
        While elapsedMs < maxCaptureMs
            Await Task.Delay(250)
            elapsedMs += 250
            If Not String.IsNullOrWhiteSpace(captureState.Buffer) AndAlso captureState.LastReceivedUtc.HasValue Then
                Dim silence As TimeSpan = DateTime.UtcNow - captureState.LastReceivedUtc.Value
                If silence.TotalMilliseconds >= dtmfTimeoutMs Then
                    Exit While
                End If
            End If
        End While

        ' With no key pressed, DtmfValue and the database row keep their earlier values.
        If Not String.IsNullOrWhiteSpace(captureState.Buffer) Then
            Dim dtmfResult As String = captureState.Buffer
            target.DtmfValue = dtmfResult
            If target.Id > 0 Then
                _databaseLogger.UpdateAutoDialResult(target.Id, dtmfResult, DateTime.Now)
            End If
        End If

        manager.StopAudioFilePlayback()

        ' Any exception from the stopped playback is discarded, so hang-up and cleanup still run.
        Try
            Await playbackTask
        Catch
        End Try

        manager.Hangup()
        ClearStates(manager)
        ' This runs on a thread-pool task, so the grid refresh is marshalled to the UI thread to
        ' show the updated DtmfValue. A form closed meanwhile has no window to post to.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then
            Return
        End If
        dgvTargets.BeginInvoke(Sub()
                                   dgvTargets.Refresh()
                               End Sub)
    End Function

End Class
