' Main softphone window. It loads a per-user JSON settings profile, builds a CallManager from it,
' and turns that manager's events into status labels, ring sounds and call-log grid reloads.
' Buttons, keys, extension shortcut buttons and a system-wide Ctrl+F1 hotkey all drive dialing,
' answering, hold, transfer and hangup through that one manager. Three check-box modes can handle
' incoming calls automatically; a customer-level lookup against SQL Server chooses the greeting
' and target extension for one of them. Every settings change rewrites the profile file, and
' InitializeFromSettings then rebuilds the loggers, recorder and call manager. Until a profile
' loads or is saved, _callManager and _databaseLogger stay Nothing, and most handlers check for
' that.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.SqlClient
Imports System.Web.Script.Serialization

Public Class Form1

    ''' <summary>
    ''' Identifier for this window's single RegisterHotKey registration. WndProc compares
    ''' WM_HOTKEY's WParam against it, so registration, unregistration and that check must all use
    ''' the same value.
    ''' </summary>
    Private Const HotkeyId As Integer = 1001
    ''' <summary>
    ''' Win32 values. WM_HOTKEY is the message posted when a registered hotkey fires, and
    ''' MOD_CONTROL together with VK_F1 makes the Ctrl+F1 combination.
    ''' </summary>
    Private Const WM_HOTKEY As Integer = &H312
    Private Const MOD_CONTROL As Integer = &H2
    Private Const VK_F1 As Integer = &H70

    ''' <summary>
    ''' Registers a system-wide hotkey bound to this window handle. It returns False when the
    ''' combination can't be taken, for example when another program already holds it.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function RegisterHotKey(ByVal hWnd As IntPtr, ByVal id As Integer, ByVal fsModifiers As UInteger, ByVal vk As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function UnregisterHotKey(ByVal hWnd As IntPtr, ByVal id As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The current profile. It is replaced wholesale on every load, and ApplySettingsToUI and
    ''' InitializeFromSettings then re-sync the form and the services from it.
    ''' </summary>
    Private _settings As New SoftPhoneSettings
    ''' <summary>
    ''' The recorder, the database logger, the call manager and the file logger are all rebuilt by
    ''' InitializeFromSettings. _databaseLogger and _callManager stay Nothing until a profile loads
    ''' or is saved.
    ''' </summary>
    Private _recordingManager As RecordingManager
    Private _databaseLogger As DatabaseLogger
    Private _callManager As CallManager
    Private _fileLogger As FileLogger
    ''' <summary>
    ''' While the call status mentions ringing, this timer ticks every 1200 ms and plays the system
    ''' Asterisk sound as an audible ringback.
    ''' </summary>
    Private _ringbackTimer As Timer
    Private _incomingRingPlayer As Media.SoundPlayer
    ''' <summary>
    ''' True while the incoming ring tone is looping, so repeated ringing statuses don't restart the
    ''' sound.
    ''' </summary>
    Private _incomingRingPlaying As Boolean
    Private _extensionsGroup As GroupBox
    Private _extensionsFlow As FlowLayoutPanel
    Private _btnManageExtensions As Button
    ''' <summary>
    ''' Height of the settings panel as the designer laid it out. It is captured before Load
    ''' collapses the panel and is used to grow and shrink the window by exactly that amount.
    ''' </summary>
    Private _settingsPanelExpandedHeight As Integer
    Private _settingsPanelVisible As Boolean = True
    Private _expandedMinimumSize As Size
    Private _collapsedMinimumSize As Size
    ''' <summary>
    ''' Profiles are stored as settings_&lt;token&gt;.json next to the executable. settings_last.txt
    ''' holds the full path of the profile to load at start-up.
    ''' </summary>
    Private Const SettingsFileBase As String = "settings"
    Private Const LastSettingsFileName As String = "settings_last.txt"
    ''' <summary>
    ''' Records whether RegisterHotKey succeeded. Unregistration then only runs for a live
    ''' registration, and a second register call doesn't register twice.
    ''' </summary>
    Private _hotkeyRegistered As Boolean

    Public Sub New()
        ' The recording root is set from AdressNetwork before the designer code runs, so the first
        ' RecordingManager points at that share. InitializeFromSettings recomputes the root once a
        ' profile has loaded.
        _settings.RecordingRoot = $"\\{AdressNetwork}\recordCall"

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.KeyPreview = True
        _ringbackTimer = New Timer
        _ringbackTimer.Interval = 1200
        AddHandler _ringbackTimer.Tick, AddressOf OnRingbackTick
        _recordingManager = New RecordingManager(_settings.RecordingRoot)
        _fileLogger = New FileLogger(_settings.LogDirectory)
        _incomingRingPlayer = New Media.SoundPlayer
        ' This must run before the AddHandler for _btnManageExtensions below. That button is
        ' created here, and adding a handler to a Nothing field would throw.
        InitializeExtensionsPanel()
        ' KeyPreview lets these form-level handlers see keys before the focused control. That is
        ' how digits typed anywhere reach the dial box or DTMF, and how Enter and Escape answer or
        ' hang up.
        AddHandler Me.KeyPress, AddressOf Form1_KeyPress
        AddHandler Me.KeyDown, AddressOf Form1_KeyDown
        AddHandler txtDialNumber.KeyDown, AddressOf txtDialNumber_KeyDown

        AddHandler btnSaveSettings.Click, AddressOf btnSaveSettings_Click
        AddHandler btnCall.Click, AddressOf btnCall_Click
        AddHandler btnHangup.Click, AddressOf btnHangup_Click
        AddHandler btnTransfer.Click, AddressOf btnTransfer_Click
        AddHandler btnSurvey.Click, AddressOf btnSurvey_Click
        AddHandler btnPause.Click, AddressOf btnPause_Click
        AddHandler btnHold.Click, AddressOf btnHold_Click
        AddHandler btnRefreshLogs.Click, AddressOf btnRefreshLogs_Click
        AddHandler btnDownloadRecording.Click, AddressOf btnDownloadRecording_Click
        AddHandler lblIncomingNumber.TextChanged, AddressOf lblIncomingNumber_TextChanged

        AddHandler dgvCallLog.CellContentClick, AddressOf dgvCallLog_CellContentClick
        AddHandler txtIncomingRingTone.Leave, AddressOf txtIncomingRingTone_Leave
        AddHandler txtSoundOfSaf.Leave, AddressOf txtSoundOfSaf_Leave
        AddHandler txtNetwork.Leave, AddressOf txtNetwork_Leave
        AddHandler profilesToolStripMenuItem.DropDownOpening, AddressOf profilesToolStripMenuItem_DropDownOpening
        AddHandler profilesReloadToolStripMenuItem.Click, AddressOf profilesReloadToolStripMenuItem_Click
        AddHandler autoDialerToolStripMenuItem.Click, AddressOf autoDialerToolStripMenuItem_Click
        AddHandler btnDisable.Click, AddressOf btnDisable_Click
        AddHandler _btnManageExtensions.Click, AddressOf btnManageExtensions_Click
        AddHandler chposhtibaniLevel.CheckedChanged, AddressOf chposhtibaniLevel_CheckedChanged
        AddHandler chNazarsanji.CheckedChanged, AddressOf chNazarsanji_CheckedChanged
        AddHandler chAuto314.CheckedChanged, AddressOf chAuto314_CheckedChanged
        AddHandler chAutoAnswerSaf.CheckedChanged, AddressOf chAutoAnswerSaf_CheckedChanged
        AddHandler rdUDP.CheckedChanged, AddressOf rdSipTransport_CheckedChanged
        AddHandler rdTCP.CheckedChanged, AddressOf rdSipTransport_CheckedChanged
        AddHandler btnLevelSupport.Click, AddressOf btnLevelSupport_Click
        AddHandler btnToggleSettings.Click, AddressOf btnToggleSettings_Click
        AddHandler lblIncomingNumber.Click, AddressOf lblIncomingNumber_Click
        ' The panel height and both minimum sizes are read while the panel is still expanded as
        ' designed. Example: a minimum height of 700 and a panel height of 250 give a collapsed
        ' minimum height of 450. Math.Max keeps the result from going negative.
        _settingsPanelExpandedHeight = panelSettings.Height
        _expandedMinimumSize = MinimumSize
        _collapsedMinimumSize = New Size(MinimumSize.Width, Math.Max(MinimumSize.Height - _settingsPanelExpandedHeight, 0))

    End Sub

    Private Sub lblIncomingNumber_TextChanged()

    End Sub

    ''' <summary>
    ''' Logging never throws. A missing logger is skipped and any logger exception is swallowed, so
    ''' event handlers can call this at any time.
    ''' </summary>
    Private Sub LogInfo(message As String)
        Try
            _fileLogger?.Log(message)
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Builds the extension shortcut area in code and places it inside groupCallControls. The flow
    ''' panel wraps and scrolls when there are more buttons than fit.
    ''' </summary>
    Private Sub InitializeExtensionsPanel()
        _extensionsGroup = New GroupBox() With {
            .Text = "Extensions",
            .Size = New Size(760, 120),
            .Location = New Point(16, 150),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }

        ' The Manage button sits 110 px from the group's right edge and is anchored right, so it
        ' stays in the corner when the group widens.
        _btnManageExtensions = New Button() With {
            .Text = "Manage",
            .Size = New Size(100, 28),
            .Location = New Point(_extensionsGroup.Width - 110, 20),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }

        _extensionsFlow = New FlowLayoutPanel() With {
            .Location = New Point(10, 52),
            .Size = New Size(_extensionsGroup.Width - 20, 58),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .AutoScroll = True,
            .WrapContents = True
        }

        _extensionsGroup.Controls.Add(_btnManageExtensions)
        _extensionsGroup.Controls.Add(_extensionsFlow)
        groupCallControls.Controls.Add(_extensionsGroup)
    End Sub

    ''' <summary>
    ''' Reads the saved extension list and redraws the buttons. It is also the handler for the
    ''' extensions dialog's Saved event.
    ''' </summary>
    Private Sub LoadExtensionButtons()
        Dim items = LocalExtensionStore.Load()
        RenderExtensionButtons(items)
    End Sub

    ''' <summary>
    ''' Returns True when the customer's support has ended. It reads the first stored fldDateEngheza
    ''' value for the code and compares it, as a number, with today's date built from gstrYear,
    ''' gstrMonth and gStrDay. It returns False for a blank code, missing settings, no row, a null
    ''' value or any database error.
    ''' </summary>
    Public Function EndOfPoshtibani(ShomareMoshtari As String)
        If String.IsNullOrWhiteSpace(ShomareMoshtari) Then
            Return False
        End If
        If _settings Is Nothing Then
            Return False
        End If

        Dim dateValue As Long = 0
        Try
            Using connection As New SqlConnection(_settings.GetSqlConnectionString())
                connection.Open()
                Dim sql As String = "SELECT TOP 1 fldDateEngheza FROM  almasaccounting.tblTamdid WHERE fldCodeMoshtari = @code"
                Using command As New SqlCommand(sql, connection)
                    command.Parameters.AddWithValue("@code", ShomareMoshtari.Trim())
                    Dim result = command.ExecuteScalar()
                    If result Is Nothing OrElse result Is DBNull.Value Then
                        Return False
                    End If
                    ' If the stored value doesn't parse as a Long, dateValue stays 0. That is
                    ' below any current date, so the customer is reported as ended.
                    Long.TryParse(result.ToString(), dateValue)
                End Using
            End Using
        Catch
            Return False
        End Try

        ' The date is packed into one number so it compares in order with the stored value. For
        ' example, year 1403, month 11 and day 3 give 14031103, and a stored 14031102 counts as
        ' ended.
        Dim currentDate As Double = (gstrYear * 10000) + (gstrMonth * 100) + gStrDay
        Return dateValue <= currentDate
    End Function

    ''' <summary>
    ''' Looks up the caller's level and customer code. It returns "expire" when that customer's
    ''' support has ended and the level text otherwise. A lookup that finds nothing yields "unknow"
    ''' with an empty code, and an empty code is never treated as ended.
    ''' </summary>
    Public Function TypeOfPoshtibani(Tell)
        Tell = CorrectPhone(Tell)
        Dim levelAndCode As Tuple(Of String, String) = levelsupport(Tell)
        Dim strNoeKasbOKar As String = levelAndCode.Item1
        Dim strShomareMoshtari As String = levelAndCode.Item2
        Dim expired = EndOfPoshtibani(strShomareMoshtari)
        If (expired = True) Then
            Return "expire"
        Else
            Return strNoeKasbOKar
        End If
    End Function

    ''' <summary>
    ''' Replaces all shortcut buttons with one button per entry. Entries that are Nothing or have a
    ''' blank extension get no button.
    ''' </summary>
    Private Sub RenderExtensionButtons(items As List(Of ExtensionEntry))
        If _extensionsFlow Is Nothing Then
            Return
        End If

        _extensionsFlow.SuspendLayout()
        ' The list is snapshotted with ToList because disposing a control removes it from its
        ' parent's collection during the loop. Old buttons are disposed explicitly because
        ' Controls.Clear only detaches them.
        For Each oldButton In _extensionsFlow.Controls.OfType(Of Button)().ToList()
            oldButton.Dispose()
        Next
        _extensionsFlow.Controls.Clear()

        For Each entry In items
            If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.Extension) Then
                Continue For
            End If

            Dim button As New Button()
            button.Text = $"{entry.Title}{Environment.NewLine}{entry.Extension}"
            button.Size = New Size(120, 48)
            ' The extension is kept in Tag. ExtensionButton_Click reads it back from there rather
            ' than from the two-line caption.
            button.Tag = entry.Extension
            AddHandler button.Click, AddressOf ExtensionButton_Click
            _extensionsFlow.Controls.Add(button)
        Next

        _extensionsFlow.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Example: user "sip.user" maps to settings_sip_user.json in the application folder, and a
    ''' blank user maps to settings_default.json.
    ''' </summary>
    Private Function GetSettingsPathForUser(userName As String) As String
        Dim token As String = NormalizeFileToken(userName)
        Dim fileName As String = $"{SettingsFileBase}_{token}.json"
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)
    End Function

    Private Function GetLastSettingsPointerPath() As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, LastSettingsFileName)
    End Function

    ''' <summary>
    ''' Keeps letters and digits and turns every other character into an underscore, after trimming.
    ''' For example, " a b " becomes "a_b", and blank input gives "default".
    ''' </summary>
    Private Function NormalizeFileToken(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "default"
        End If

        Dim builder As New StringBuilder()
        For Each ch As Char In value.Trim()
            If Char.IsLetterOrDigit(ch) Then
                builder.Append(ch)
            Else
                builder.Append("_")
            End If
        Next

        Dim token As String = builder.ToString()
        If String.IsNullOrWhiteSpace(token) Then
            Return "default"
        End If

        Return token
    End Function

    ''' <summary>
    ''' Writes the whole profile to the file named after the current SIP user, then points
    ''' settings_last.txt at it so the next start opens this profile. Changing the user name
    ''' therefore writes a new profile file and leaves the old one in place.
    ''' </summary>
    Private Sub SaveSettingsToDisk()
        Dim serializer As New JavaScriptSerializer()
        Dim json As String = serializer.Serialize(_settings)
        Dim path As String = GetSettingsPathForUser(_settings.SipUsername)
        IO.File.WriteAllText(path, json)
        IO.File.WriteAllText(GetLastSettingsPointerPath(), path)
    End Sub

    ''' <summary>
    ''' Start-up load. It follows settings_last.txt, falls back to settings_default.json, and
    ''' returns False if that file is missing or its JSON can't be read. On success it rewrites the
    ''' pointer, fills the form and rebuilds the call manager, and failures are only logged.
    ''' </summary>
    Private Function TryLoadSettingsFromDisk() As Boolean
        Dim path As String = Nothing
        Dim lastPath As String = GetLastSettingsPointerPath()
        If IO.File.Exists(lastPath) Then
            path = IO.File.ReadAllText(lastPath).Trim()
        End If
        If String.IsNullOrWhiteSpace(path) Then
            path = GetSettingsPathForUser("default")
        End If
        If Not IO.File.Exists(path) Then
            Return False
        End If

        Try
            Dim json As String = IO.File.ReadAllText(path)
            Dim serializer As New JavaScriptSerializer()
            Dim loaded As SoftPhoneSettings = serializer.Deserialize(Of SoftPhoneSettings)(json)
            If loaded Is Nothing Then
                Return False
            End If
            _settings = loaded
            IO.File.WriteAllText(GetLastSettingsPointerPath(), path)
            ApplySettingsToUI()
            InitializeFromSettings()
            Return True
        Catch ex As Exception
            LogInfo($"Settings load failed: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the profile into the controls. Setting the check boxes and radio buttons raises their
    ''' change handlers when a value actually changes, and those handlers save the profile again.
    ''' The network box and AdressNetwork are overwritten only when the profile has an address.
    ''' </summary>
    Private Sub ApplySettingsToUI()
        txtSipServer.Text = _settings.SipServerIp
        txtSipUser.Text = _settings.SipUsername
        txtSipPassword.Text = _settings.SipPassword
        txtSipLocalPort.Text = _settings.SipLocalPort.ToString()
        txtIncomingRingTone.Text = _settings.IncomingRingTonePath
        txtSoundOfSaf.Text = _settings.SoundOfSafPath
        txtDatabaseServer.Text = _settings.DatabaseServer
        txtDatabaseName.Text = _settings.DatabaseName
        txtDatabaseUser.Text = _settings.DatabaseUser
        txtDatabasePassword.Text = _settings.DatabasePassword
        chposhtibaniLevel.Checked = _settings.PoshtibaniLevelEnabled
        chNazarsanji.Checked = _settings.SurveyOnExternalEnabled
        chAuto314.Checked = _settings.Auto314Enabled
        chAutoAnswerSaf.Checked = _settings.AutoAnswerSafEnabled
        ApplySipTransportSelectionToUi(_settings.SipTransportProtocol)
        If Not String.IsNullOrWhiteSpace(_settings.NetworkAddress) Then
            txtNetwork.Text = _settings.NetworkAddress
            AdressNetwork = _settings.NetworkAddress
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds every service from _settings in dependency order: the recording root, the shared
    ''' ActiveSettings, the recorder, both loggers, and then a fresh call manager wired to this
    ''' form's handlers. It runs after every load, save and network change.
    ''' </summary>
    Private Sub InitializeFromSettings()
        If Not String.IsNullOrWhiteSpace(_settings.NetworkAddress) Then
            AdressNetwork = _settings.NetworkAddress
        End If
        _settings.RecordingRoot = $"\\{AdressNetwork}\recordCall"
        ActiveSettings = _settings
        _recordingManager = New RecordingManager(_settings.RecordingRoot)
        _fileLogger = New FileLogger(_settings.LogDirectory)
        _incomingRingPlayer = New Media.SoundPlayer()
        _databaseLogger = New DatabaseLogger(_settings)
        ' The previous phone hangs up, unregisters and frees its local port before the new one binds
        ' it, and its events no longer reach the form.
        If _callManager IsNot Nothing Then
            _callManager.SetEnabled(False)
            RemoveHandler _callManager.CallStatusChanged, AddressOf OnCallStatusChanged
            RemoveHandler _callManager.PhoneStatusChanged, AddressOf OnPhoneStatusChanged
            RemoveHandler _callManager.RegistrationStateChanged, AddressOf OnRegistrationStateChanged
            RemoveHandler _callManager.CallLogged, AddressOf OnCallLogged
            RemoveHandler _callManager.IncomingCallReceived, AddressOf OnIncomingCallReceived
            RemoveHandler _callManager.CallEnded, AddressOf OnCallEnded
        End If
        _callManager = New CallManager(_recordingManager, _databaseLogger)
        AddHandler _callManager.CallStatusChanged, AddressOf OnCallStatusChanged
        AddHandler _callManager.PhoneStatusChanged, AddressOf OnPhoneStatusChanged
        AddHandler _callManager.RegistrationStateChanged, AddressOf OnRegistrationStateChanged
        AddHandler _callManager.CallLogged, AddressOf OnCallLogged
        AddHandler _callManager.IncomingCallReceived, AddressOf OnIncomingCallReceived
        AddHandler _callManager.CallEnded, AddressOf OnCallEnded
        ' Handlers are attached before Initialize, so status and registration events raised during
        ' start-up already reach the form.
        _callManager.Initialize(_settings)
        ' The captions are taken from the new manager's pause and enable state. Otherwise they
        ' would still describe the old manager.
        btnPause.Text = If(_callManager.IsPaused, "Resume", "Pause")
        btnDisable.Text = If(_callManager.IsEnabled, "Disable", "Enable")
        LoadCallLogs()
    End Sub

    ''' <summary>
    ''' Start-up order: CurrentFullJalaliDate runs first, then the last profile loads, then the
    ''' settings panel collapses and the window shrinks by its height. If no profile loads, the
    ''' services stay unbuilt and the dial box gets focus.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CurrentFullJalaliDate()
        If Not TryLoadSettingsFromDisk() Then
            txtDialNumber.Focus()
        End If
        SetSettingsPanelVisible(False, True)
        RefreshProfilesMenu()
        If _callManager IsNot Nothing Then
            btnDisable.Text = If(_callManager.IsEnabled, "Disable", "Enable")
        End If
        LoadExtensionButtons()
    End Sub

    ''' <summary>
    ''' The hotkey belongs to the window handle. It is registered whenever a handle exists and
    ''' released before that handle goes away, so a recreated handle gets a fresh registration.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        RegisterGlobalHotkey()
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        UnregisterGlobalHotkey()
        MyBase.OnHandleDestroyed(e)
    End Sub

    ''' <summary>
    ''' Hotkey messages for this id are consumed here and not passed on. Every other message goes to
    ''' the base window procedure.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_HOTKEY AndAlso m.WParam.ToInt32() = HotkeyId Then
            BringToForeground()
            Exit Sub
        End If

        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Both guards let this be called repeatedly: nothing happens once registered or before the
    ''' handle exists. A failure is only logged, and the app then runs without the hotkey.
    ''' </summary>
    Private Sub RegisterGlobalHotkey()
        If _hotkeyRegistered Then
            Exit Sub
        End If
        If Not Me.IsHandleCreated Then
            Exit Sub
        End If
        Dim registered As Boolean = RegisterHotKey(Me.Handle, HotkeyId, MOD_CONTROL, VK_F1)
        _hotkeyRegistered = registered
        If Not registered Then
            LogInfo("Global hotkey CTRL+F1 registration failed.")
        End If
    End Sub

    Private Sub UnregisterGlobalHotkey()
        If Not _hotkeyRegistered Then
            Exit Sub
        End If
        If Not Me.IsHandleCreated Then
            Exit Sub
        End If
        UnregisterHotKey(Me.Handle, HotkeyId)
        _hotkeyRegistered = False
    End Sub

    ''' <summary>
    ''' Validates the server, user and port, copies the text fields into _settings, saves, and
    ''' rebuilds the services. The level, survey and 314 check boxes aren't read here, because their
    ''' own handlers already keep _settings current. Any exception is shown in a message box rather
    ''' than thrown.
    ''' </summary>
    Private Sub btnSaveSettings_Click(sender As Object, e As EventArgs)
        Try
            If String.IsNullOrWhiteSpace(txtSipServer.Text) OrElse String.IsNullOrWhiteSpace(txtSipUser.Text) Then
                MessageBox.Show("SIP settings are required.", "Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            _settings.SipServerIp = txtSipServer.Text.Trim()
            _settings.SipUsername = txtSipUser.Text.Trim()
            _settings.SipPassword = txtSipPassword.Text.Trim()
            Dim localPort As Integer
            ' The port must be from 1 to IPEndPoint.MaxPort (65535). Input such as "0", "70000" or
            ' non-numeric text stops the save before anything is written to disk.
            If Not Integer.TryParse(txtSipLocalPort.Text.Trim(), localPort) OrElse localPort <= 0 OrElse localPort > Net.IPEndPoint.MaxPort Then
                MessageBox.Show("Invalid local SIP port.", "Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            _settings.SipLocalPort = localPort
            _settings.IncomingRingTonePath = txtIncomingRingTone.Text.Trim()
            _settings.SoundOfSafPath = txtSoundOfSaf.Text.Trim()
            _settings.DatabaseServer = txtDatabaseServer.Text.Trim()
            _settings.DatabaseName = txtDatabaseName.Text.Trim()
            _settings.DatabaseUser = txtDatabaseUser.Text.Trim()
            _settings.DatabasePassword = txtDatabasePassword.Text.Trim()
            _settings.AutoAnswerSafEnabled = chAutoAnswerSaf.Checked
            _settings.SipTransportProtocol = GetSelectedSipTransportProtocol()

            _settings.NetworkAddress = txtNetwork.Text.Trim()
            If Not String.IsNullOrWhiteSpace(_settings.NetworkAddress) Then
                AdressNetwork = _settings.NetworkAddress
            End If
            LogInfo($"Settings saved - SIP={_settings.SipServerIp}:{_settings.SipServerPort} user={_settings.SipUsername}, DB={_settings.DatabaseServer}\{_settings.DatabaseName}")
            ' The save comes before InitializeFromSettings, so the new call manager starts from
            ' the persisted values. The profile menu is refreshed because a new user name creates
            ' a new profile file.
            SaveSettingsToDisk()
            InitializeFromSettings()
            RefreshProfilesMenu()
            MessageBox.Show("Settings saved.", "Settings", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show($"Save settings failed: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The new state is the inverse of the manager's current one, and the caption names the action
    ''' the next click will perform.
    ''' </summary>
    Private Sub btnPause_Click(sender As Object, e As EventArgs)
        If _callManager Is Nothing Then
            MessageBox.Show("SIP settings are not loaded.", "Pause", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim paused As Boolean = Not _callManager.IsPaused
        _callManager.SetPaused(paused)
        btnPause.Text = If(paused, "Resume", "Pause")
    End Sub


    Private Sub btnRefreshLogs_Click(sender As Object, e As EventArgs)
        LogInfo("Refreshing call log grid")
        LoadCallLogs()
    End Sub

    ''' <summary>
    ''' Uses the row under the grid's current cell. Explorer's /select switch opens the recording's
    ''' folder with that file highlighted.
    ''' </summary>
    Private Sub btnDownloadRecording_Click(sender As Object, e As EventArgs)
        Dim selectedRecord = TryCast(dgvCallLog.CurrentRow?.DataBoundItem, CallRecord)
        If selectedRecord Is Nothing OrElse String.IsNullOrWhiteSpace(selectedRecord.RecordingPath) Then
            MessageBox.Show("ابتدا یک تماس را انتخاب کنید که ضبط دارد.", "هیچ ضبطی مشخص نشده", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        If Not IO.File.Exists(selectedRecord.RecordingPath) Then
            MessageBox.Show("فایل ضبط در مسیر مشخص شده پیدا نشد.", "خطا", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Process.Start(New ProcessStartInfo("explorer.exe", $"/select,""{selectedRecord.RecordingPath}""") With {
            .UseShellExecute = True
        })
    End Sub

    ''' <summary>
    ''' Enter in the dial box acts like clicking Call, and the key press is suppressed so the text
    ''' box doesn't also process it.
    ''' </summary>
    Private Sub txtDialNumber_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            btnCall.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the grid from the database using the number and extension filter boxes. It does
    ''' nothing before the services exist, and EnsureCallButtonColumn adds the button column after
    ''' binding.
    ''' </summary>
    Private Sub LoadCallLogs()
        If _databaseLogger Is Nothing Then
            Exit Sub
        End If
        Try
            LogInfo($"Loading call history filters number=' {txtFilterNumber.Text.Trim()} ' extension=' {txtFilterExtension.Text.Trim()} '")
            Dim records = _databaseLogger.GetCallHistory(txtFilterNumber.Text.Trim(), txtFilterExtension.Text.Trim())
            dgvCallLog.DataSource = records
            EnsureCallButtonColumn()
        Catch ex As Exception
            MessageBox.Show($"Load call history failed: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' CallManager events can arrive off the UI thread, so the update is posted with BeginInvoke.
    ''' The status is logged first, on the raising thread.
    ''' </summary>
    Private Sub OnCallStatusChanged(sender As Object, status As String)
        LogInfo($"Call status reported: {status}")
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() UpdateCallStatus(status))
        Else
            UpdateCallStatus(status)
        End If
    End Sub

    ''' <summary>
    ''' One status drives several things: the translated status line and the colour of the incoming
    ''' number. The number turns green when connected or answered, and red on failure, rejection or
    ''' a missed call. The same status can play a system sound, bring the window forward for
    ''' incoming or ringing statuses, and update both ring loops. Statuses that match no rule leave
    ''' the colour as it was.
    ''' </summary>
    Private Sub UpdateCallStatus(status As String)
        Dim translatedStatus = TranslateCallStatus(status)
        lblCallStatus.Text = $"وضعیت تماس: {translatedStatus}"
        Dim loweredStatus = status.ToLowerInvariant()
        If loweredStatus.Contains("call connected") OrElse loweredStatus.Contains("call answered") Then
            lblIncomingNumber.ForeColor = Color.Green
        ElseIf (loweredStatus.Contains("call failed") OrElse loweredStatus.Contains("rejected")) OrElse loweredStatus.Contains("missed") Then
            lblIncomingNumber.ForeColor = Color.Red
        End If
        ' "ring" also matches "ringing", so every ringing update plays the Hand sound in addition
        ' to the ringback timer's ticks.
        If loweredStatus.Contains("ring") Then
            System.Media.SystemSounds.Hand.Play()
        End If
        If loweredStatus.Contains("incoming call") OrElse loweredStatus.Contains("ringing") Then
            BringToForeground()
        End If
        UpdateRingback(status)
        UpdateIncomingRing(status)
    End Sub

    ''' <summary>
    ''' Translates the status phrase by phrase, ignoring case, so a status that combines a known
    ''' phrase with other text keeps that other text untouched. Blank input is returned as it is.
    ''' </summary>
    Private Function TranslateCallStatus(status As String) As String
        If String.IsNullOrWhiteSpace(status) Then
            Return status
        End If

        Dim translated = status
        Dim replacements As New Dictionary(Of String, String) From {
            {"Call on hold", "تماس در حالت انتظار"},
            {"Hold released", "حالت انتظار برداشته شد"},
            {"Call swapped", "تماس جابه‌جا شد"},
            {"Hold signaled", "درخواست انتظار ارسال شد"},
            {"Hold released signaled", "درخواست برداشتن انتظار ارسال شد"},
            {"Hold signaling unavailable", "ارسال درخواست انتظار ممکن نیست"},
            {"Phone disabled", "تلفن غیرفعال"},
            {"Phone paused", "تلفن در حالت مکث"},
            {"Phone ready", "تلفن آماده"},
            {"Call connected", "تماس برقرار شد"},
            {"Call answered", "تماس پاسخ داده شد"},
            {"Call failed", "تماس ناموفق"},
            {"Call hung up", "تماس قطع شد"},
            {"Call finalize failed", "پایان تماس ناموفق"},
            {"Hangup failed", "قطع تماس ناموفق"},
            {"No active call to hang up", "تماس فعالی برای قطع وجود ندارد"},
            {"No active call for DTMF", "تماس فعالی برای DTMF وجود ندارد"},
            {"No active user agent for DTMF", "عامل کاربر فعالی برای DTMF وجود ندارد"},
            {"DTMF send failed", "ارسال DTMF ناموفق"},
            {"DTMF sent", "ارسال DTMF"},
            {"Incoming call", "تماس ورودی"},
            {"Incoming call ringing", "تماس ورودی در حال زنگ"},
            {"Incoming call rejected", "تماس ورودی رد شد"},
            {"Incoming call answer failed", "پاسخ به تماس ورودی ناموفق"},
            {"Incoming call cancelled", "تماس ورودی لغو شد"},
            {"Incoming call hung up", "تماس ورودی قطع شد"},
            {"Incoming call error", "خطا در تماس ورودی"},
            {"Incoming ring timeout", "مهلت زنگ تماس ورودی تمام شد"},
            {"Incoming call cancelled (notify)", "تماس ورودی لغو شد (اعلان)"},
            {"Incoming call cancelled (poll)", "تماس ورودی لغو شد (پول)"},
            {"Ringing response sent", "پاسخ Ringing ارسال شد"},
            {"Ringing response failed", "ارسال پاسخ Ringing ناموفق"},
            {"Ringing response sent (transport)", "پاسخ Ringing ارسال شد (Transport)"},
            {"Ringing response sent (UAS)", "پاسخ Ringing ارسال شد (UAS)"},
            {"Answering incoming call", "در حال پاسخ به تماس ورودی"},
            {"Transferring to extension", "در حال انتقال به داخلی"},
            {"Transfer failed", "انتقال ناموفق"},
            {"No active call to transfer", "تماس فعالی برای انتقال وجود ندارد"},
            {"Audio source not ready", "منبع صوتی آماده نیست"},
            {"Contact set", "Contact تنظیم شد"},
            {"Contact host set", "Contact host تنظیم شد"},
            {"SIP", "SIP"}
        }

        For Each pair In replacements.OrderByDescending(Function(p) p.Key.Length)
            ' Each key is replaced in turn across the whole text, the longest first, so "Incoming
            ' call ringing" is translated whole before the shorter "Incoming call" it contains.
            translated = ReplaceIgnoreCase(translated, pair.Key, pair.Value)
        Next

        Return translated
    End Function

    ''' <summary>
    ''' Escape makes keys such as "(notify)" match literally. The replacement values contain no $,
    ''' so they are inserted exactly as written.
    ''' </summary>
    Private Function ReplaceIgnoreCase(input As String, find As String, replaceWith As String) As String
        Return Regex.Replace(input, Regex.Escape(find), replaceWith, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Re-posts itself to the UI thread when needed, so the label update and the ring stop run
    ''' there. A connected or answered status stops the incoming ring tone.
    ''' </summary>
    Private Sub OnPhoneStatusChanged(sender As Object, status As String)
        LogInfo($"Phone status updated: {status}")
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() OnPhoneStatusChanged(sender, status))
        Else
            lblPhoneStatus.Text = status
            Dim loweredStatus = status.ToLowerInvariant()


            If loweredStatus.Contains("call connected") OrElse loweredStatus.Contains("call answered") Then
                StopIncomingRing()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only updates the connection label, always on the UI thread.
    ''' </summary>
    Private Sub OnRegistrationStateChanged(sender As Object, status As String)
        LogInfo($"Registration state changed: {status}")
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() lblConnectionStatus.Text = $"وضعیت اتصال: {status}")
        Else
            lblConnectionStatus.Text = $"وضعیت اتصال: {status}"
        End If
    End Sub

    ''' <summary>
    ''' Queues a grid reload after each finished call, even when already on the UI thread. The
    ''' disposed and handle checks come first because BeginInvoke needs a live window handle.
    ''' </summary>
    Private Sub OnCallLogged(sender As Object, record As CallRecord)
        If record Is Nothing Then
            LogInfo("Call logged event received with no record.")
            Exit Sub
        End If
        LogInfo($"Call logged: {record.Direction} {record.PhoneNumber} ext={record.ExtensionNumber} duration={record.DurationSeconds}s path={record.RecordingPath}")
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then
            Exit Sub
        End If
        Me.BeginInvoke(Sub() LoadCallLogs())
    End Sub

    ''' <summary>
    ''' Records an incoming caller as the source with destination 314, using only the digits of the
    ''' number. Numbers with no digits are skipped. Failures are logged and never reach the caller,
    ''' because this also runs from a background task.
    ''' </summary>
    Private Sub SaveDials(number As String)
        Dim normalizedNumber = NormalizeDialNumberForSave(number)
        If String.IsNullOrWhiteSpace(normalizedNumber) Then
            LogInfo($"SaveDials skipped: no numeric caller id in '{number}'.")
            Exit Sub
        End If

        Try
            Dim gconnect As New DialsWriter
            gconnect.gAp($"INSERT INTO DialsNew(src, dst) VALUES ({normalizedNumber}, 314)")
            LogInfo($"SaveDials inserted src={normalizedNumber} dst=314")
        Catch ex As Exception
            LogInfo($"SaveDials failed for '{number}': {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Example: "+98 (912) 123" becomes "98912123", and text with no digits gives an empty string.
    ''' </summary>
    Private Function NormalizeDialNumberForSave(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If

        Dim digits As New StringBuilder()
        For Each ch As Char In value
            If Char.IsDigit(ch) Then
                digits.Append(ch)
            End If
        Next

        Return digits.ToString()
    End Function

    ''' <summary>
    ''' Starts the ringback timer on the first status containing "ringing" and stops it on any
    ''' status that doesn't. The next non-ringing update, such as connected or failed, therefore
    ''' silences it.
    ''' </summary>
    Private Sub UpdateRingback(status As String)
        If _ringbackTimer Is Nothing Then
            Exit Sub
        End If
        Dim loweredStatus = status.ToLowerInvariant()
        Dim ringing As Boolean = loweredStatus.Contains("ringing")
        If ringing Then
            If Not _ringbackTimer.Enabled Then
                _ringbackTimer.Start()
            End If
        ElseIf _ringbackTimer.Enabled Then
            _ringbackTimer.Stop()
        End If
    End Sub

    Private Sub OnRingbackTick(sender As Object, e As EventArgs)
        System.Media.SystemSounds.Asterisk.Play()
    End Sub


    ''' <summary>
    ''' Routes digits, * and # typed while none of the listed text boxes has focus. During an active
    ''' call they go out as DTMF; otherwise they are appended to the dial box, which takes focus.
    ''' Keys typed into any listed box are left to that box.
    ''' </summary>
    Private Sub Form1_KeyPress(sender As Object, e As KeyPressEventArgs)
        If txtPassSetting.Focused = True Or
            txtSipUser.Focused = True Or
            txtSipServer.Focused = True Or
            txtSipPassword.Focused = True Or
            txtDatabaseServer.Focused = True Or
            txtDatabasePassword.Focused = True Or
            txtDatabaseName.Focused = True Or
            txtDatabaseUser.Focused = True Or
            txtIncomingRingTone.Focused = True Or
            txtSoundOfSaf.Focused = True Or
            txtFilterExtension.Focused = True Or
            txtFilterNumber.Focused = True Or
            txtNetwork.Focused = True Or
            txtSipLocalPort.Focused = True Or
            txtDialNumber.Focused = True Then
            Exit Sub
        End If
        If Char.IsDigit(e.KeyChar) OrElse e.KeyChar = "*"c OrElse e.KeyChar = "#"c Then
            Dim keyChar = e.KeyChar.ToString()
            If _callManager IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_callManager.ActiveCallNumber) Then
                e.Handled = True
                ' DTMF is sent on a pool thread and not awaited, so the UI thread isn't blocked
                ' while it goes out.
                Task.Run(Async Function()
                             Await _callManager.SendDtmfAsync(keyChar)
                         End Function)
                Exit Sub
            End If
            If Not txtDialNumber.Focused Then
                txtDialNumber.Focus()
            End If
            ' The caret moves to the end so the digit is appended even if part of the text was
            ' selected.
            txtDialNumber.SelectionStart = txtDialNumber.TextLength
            txtDialNumber.SelectedText = keyChar
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enter answers a ringing incoming call through btnCall. Escape goes through btnHangup while a
    ''' call is ringing or active, so both keys follow the same rules as the buttons. When neither
    ''' case applies, the key passes on untouched.
    ''' </summary>
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            If _callManager IsNot Nothing AndAlso _callManager.HasPendingIncomingCall Then
                e.SuppressKeyPress = True
                btnCall.PerformClick()
            End If
        ElseIf e.KeyCode = Keys.Escape Then
            If _callManager IsNot Nothing AndAlso (_callManager.HasPendingIncomingCall OrElse Not String.IsNullOrWhiteSpace(_callManager.ActiveCallNumber)) Then
                e.SuppressKeyPress = True
                btnHangup.PerformClick()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs on the UI thread. It silences both ring sounds, clears the dial box, and turns the
    ''' number red when the end reason mentions failure, rejection, cancellation ("cancel" also
    ''' matches "cancelled") or hang-up.
    ''' </summary>
    Private Sub OnCallEnded(sender As Object, reason As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() OnCallEnded(sender, reason))
        Else
            StopIncomingRing()
            _ringbackTimer?.Stop()
            txtDialNumber.Text = String.Empty
            Dim loweredReason = reason.ToLowerInvariant()
            If loweredReason.Contains("failed") OrElse loweredReason.Contains("rejected") OrElse loweredReason.Contains("cancel") OrElse loweredReason.Contains("hung up") Then
                lblIncomingNumber.ForeColor = Color.Red
            End If
        End If
    End Sub

    ''' <summary>
    ''' UseColumnTextForButtonValue shows "Call" on every row instead of a bound value. The name
    ''' check keeps reloads from adding a second column, and dgvCallLog_CellContentClick finds the
    ''' column by this name.
    ''' </summary>
    Private Sub EnsureCallButtonColumn()
        If dgvCallLog.Columns.Contains("CallButton") Then
            Exit Sub
        End If
        Dim callColumn As New DataGridViewButtonColumn() With {
            .Name = "CallButton",
            .HeaderText = "Call",
            .Text = "Call",
            .UseColumnTextForButtonValue = True
        }
        dgvCallLog.Columns.Add(callColumn)
    End Sub

    ''' <summary>
    ''' Builds a dial string from a logged number. It drops the first digit of a 12-character value
    ''' starting "90", adds a leading 0 to values longer than 8 characters, fixes country prefixes,
    ''' then prefixes "9". Example: "9121234567" becomes "09121234567" and is dialled as
    ''' "909121234567", while "12345678" becomes "912345678".
    ''' </summary>
    Private Function NormalizeMobile(strMobile As String) As String
        If String.IsNullOrWhiteSpace(strMobile) Then
            Return String.Empty
        End If
        Dim workingValue = strMobile.Trim()
        If workingValue.Length = 12 AndAlso workingValue.StartsWith("90") Then
            workingValue = workingValue.Substring(1)
        End If
        If workingValue.StartsWith("0") = False AndAlso workingValue.Length > 8 Then
            workingValue = "0" & workingValue
        End If
        workingValue = "9" & CorrectMobile(workingValue)

        Return workingValue
    End Function

    ''' <summary>
    ''' Example: "00989121234567" becomes "09121234567", and "9121234567" gains a leading 0.
    ''' Eight-character numbers that don't start with 0 or 9 come back unchanged.
    ''' </summary>
    Private Function CorrectMobile(strMobile As String) As String
        If strMobile.StartsWith("0") = False Then

            If strMobile.StartsWith("9") = True Then
                strMobile = "0" & strMobile
            End If
        End If
        If strMobile.StartsWith("0098") Then
            strMobile = strMobile.Replace("0098", "0")
        End If
        If strMobile.StartsWith("098") Then
            strMobile = strMobile.Replace("098", "0")
        End If
        If strMobile.StartsWith("98") Then
            strMobile = strMobile.Replace("98", "0")
        End If
        If strMobile.StartsWith("0") = False Then
            If strMobile.Length = 8 Then

            Else
                strMobile = "0" & strMobile
            End If
        End If

        Return strMobile
    End Function

    ''' <summary>
    ''' Skipped when the window already has focus. Making the form TopMost briefly and then clearing
    ''' it raises the form above other windows without leaving it pinned, and errors are ignored.
    ''' </summary>
    Private Sub BringToForeground()
        If Me.ContainsFocus Then
            Exit Sub
        End If
        Try
            If Me.WindowState = FormWindowState.Minimized Then
                Me.WindowState = FormWindowState.Normal
            End If
            Me.TopMost = True
            Me.BringToFront()
            Me.Activate()
            Me.TopMost = False
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Copies the caller's digits into the dial box and adds a leading "9" unless one is already
    ''' there; for example, "0912 123" becomes "90912123". The "-" left after a hangup and digitless
    ''' text are ignored.
    ''' </summary>
    Private Sub lblIncomingNumber_Click(sender As Object, e As EventArgs)
        Dim numberText = lblIncomingNumber.Text.Trim()
        If String.IsNullOrWhiteSpace(numberText) OrElse numberText = "-" Then
            Exit Sub
        End If

        Dim normalizedNumber As New StringBuilder()
        For Each ch As Char In numberText
            If Char.IsDigit(ch) Then
                normalizedNumber.Append(ch)
            End If
        Next

        Dim digitsOnly = normalizedNumber.ToString()
        If String.IsNullOrWhiteSpace(digitsOnly) Then
            Exit Sub
        End If

        If Not digitsOnly.StartsWith("9") Then
            digitsOnly = "9" & digitsOnly
        End If

        txtDialNumber.Text = digitsOnly
        txtDialNumber.Focus()
        txtDialNumber.SelectionStart = txtDialNumber.TextLength
    End Sub


    ''' <summary>
    ''' The profile list is rebuilt each time the menu opens, so files written by later saves
    ''' appear.
    ''' </summary>
    Private Sub profilesToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs)
        RefreshProfilesMenu()
    End Sub

    Private Sub profilesReloadToolStripMenuItem_Click(sender As Object, e As EventArgs)
        RefreshProfilesMenu()
    End Sub
    ''' <summary>
    ''' The bulk-call window needs both services, so it is refused until a profile has loaded. It
    ''' opens modelessly on the same manager, logger and profile, and receives SaveSettingsToDisk as
    ''' a delegate.
    ''' </summary>
    Private Sub autoDialerToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If _callManager Is Nothing OrElse _databaseLogger Is Nothing Then
            MessageBox.Show("Settings are not loaded.", "Auto Dialer", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim frm As New BulkCallForm(_callManager, _databaseLogger, _settings, AddressOf SaveSettingsToDisk)
        frm.Show()
    End Sub

    ''' <summary>
    ''' Works as a toggle like Pause. Disabling also stops a looping incoming ring tone, which would
    ''' otherwise keep playing with no call event left to end it.
    ''' </summary>
    Private Sub btnDisable_Click(sender As Object, e As EventArgs)
        If _callManager Is Nothing Then
            MessageBox.Show("SIP settings are not loaded.", "Disable", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim enable As Boolean = Not _callManager.IsEnabled
        _callManager.SetEnabled(enable)
        btnDisable.Text = If(enable, "Disable", "Enable")
        If Not enable Then
            StopIncomingRing()
        End If
    End Sub

    ''' <summary>
    ''' Opens a modal editor on the stored extension list; its Saved event redraws the buttons. The
    ''' dialog is disposed after it closes because ShowDialog doesn't dispose it.
    ''' </summary>
    Private Sub btnManageExtensions_Click(sender As Object, e As EventArgs)
        Dim dlg As New ExtensionsForm(LocalExtensionStore.Load())
        AddHandler dlg.Saved, AddressOf LoadExtensionButtons
        dlg.ShowDialog(Me)
        dlg.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds the Profiles submenu. The reload item is re-added first, then one item per
    ''' settings_*.json file in the application folder. Each item is captioned with the file name
    ''' without its extension and carries the full path in Tag. settings_last.txt doesn't match the
    ''' pattern.
    ''' </summary>
    Private Sub RefreshProfilesMenu()
        If profilesToolStripMenuItem Is Nothing Then
            Exit Sub
        End If
        profilesToolStripMenuItem.DropDownItems.Clear()
        profilesToolStripMenuItem.DropDownItems.Add(profilesReloadToolStripMenuItem)

        Dim files = IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, $"{SettingsFileBase}_*.json")
        For Each file In files
            Dim item As New ToolStripMenuItem(IO.Path.GetFileNameWithoutExtension(file))
            item.Tag = file
            AddHandler item.Click, AddressOf profileItem_Click
            profilesToolStripMenuItem.DropDownItems.Add(item)
        Next
    End Sub

    Private Sub profileItem_Click(sender As Object, e As EventArgs)
        Dim item = TryCast(sender, ToolStripMenuItem)
        Dim path = TryCast(item?.Tag, String)
        If String.IsNullOrWhiteSpace(path) Then
            Exit Sub
        End If
        LoadSettingsFromPath(path)
    End Sub

    ''' <summary>
    ''' Follows the same steps as TryLoadSettingsFromDisk but for a chosen file, and errors are
    ''' shown to the user. On success, the chosen file also becomes the start-up profile.
    ''' </summary>
    Private Function LoadSettingsFromPath(path As String) As Boolean
        If Not IO.File.Exists(path) Then
            MessageBox.Show("Profile not found.", "Profiles", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Try
            Dim json As String = IO.File.ReadAllText(path)
            Dim serializer As New JavaScriptSerializer()
            Dim loaded As SoftPhoneSettings = serializer.Deserialize(Of SoftPhoneSettings)(json)
            If loaded Is Nothing Then
                MessageBox.Show("Profile load failed.", "Profiles", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            _settings = loaded
            IO.File.WriteAllText(GetLastSettingsPointerPath(), path)
            ApplySettingsToUI()
            InitializeFromSettings()
            Return True
        Catch ex As Exception
            MessageBox.Show($"Profile load failed: {ex.Message}", "Profiles", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Starts the looping ring tone only when the active call is incoming and the status mentions
    ''' an incoming call or ringing. It stops the tone once a call is answered, connected, hung up
    ''' or ended. Other statuses leave the tone as it is.
    ''' </summary>
    Private Sub UpdateIncomingRing(status As String)
        If _incomingRingPlayer Is Nothing Then
            Exit Sub
        End If
        Dim loweredStatus = status.ToLowerInvariant()
        Dim incoming As Boolean = _callManager IsNot Nothing AndAlso
                                  _callManager.ActiveCallDirection = "Incoming" AndAlso
                                  (loweredStatus.Contains("incoming call") OrElse loweredStatus.Contains("ringing"))
        If incoming Then
            StartIncomingRing()
        ElseIf loweredStatus.Contains("call answered") OrElse loweredStatus.Contains("call connected") OrElse loweredStatus.Contains("call hung up") OrElse loweredStatus.Contains("call ended") Then
            StopIncomingRing()
        End If
    End Sub

    ''' <summary>
    ''' The path comes from the text box rather than _settings, so an edited path applies before the
    ''' box loses focus. PlayLooping repeats until StopIncomingRing; the call's later ringing statuses
    ''' leave it playing rather than start another loop.
    ''' </summary>
    Private Sub StartIncomingRing()
        If _incomingRingPlaying Then
            Exit Sub
        End If
        Dim path = txtIncomingRingTone.Text.Trim()
        If String.IsNullOrWhiteSpace(path) Then
            Exit Sub
        End If
        If Not IO.File.Exists(path) Then
            Exit Sub
        End If
        Try
            _incomingRingPlayer.SoundLocation = path
            _incomingRingPlayer.Load()
            _incomingRingPlayer.PlayLooping()
            _incomingRingPlaying = True
        Catch ex As Exception
            LogInfo($"Incoming ring play failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' The flag is cleared before stopping, so even if Stop throws, the next ringing status can
    ''' start the tone again.
    ''' </summary>
    Private Sub StopIncomingRing()
        _incomingRingPlaying = False
        Try
            _incomingRingPlayer?.Stop()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Leaving the box saves the ring-tone path at once, so it survives a restart without pressing
    ''' Save.
    ''' </summary>
    Private Sub txtIncomingRingTone_Leave(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            Exit Sub
        End If
        _settings.IncomingRingTonePath = txtIncomingRingTone.Text.Trim()
        SaveSettingsToDisk()
    End Sub

    ''' <summary>
    ''' Any value other than "TCP", in any case and including Nothing, is treated as UDP.
    ''' </summary>
    Private Function NormalizeSipTransportProtocol(value As String) As String
        If String.Equals(value, "TCP", StringComparison.OrdinalIgnoreCase) Then
            Return "TCP"
        End If
        Return "UDP"
    End Function

    Private Function GetSelectedSipTransportProtocol() As String
        If rdTCP.Checked Then
            Return "TCP"
        End If
        Return "UDP"
    End Function

    Private Sub ApplySipTransportSelectionToUi(value As String)
        Dim normalized = NormalizeSipTransportProtocol(value)
        ' Exactly one radio ends up checked. The one that becomes checked raises
        ' rdSipTransport_CheckedChanged, which saves the profile when the choice changed.
        rdTCP.Checked = normalized = "TCP"
        rdUDP.Checked = normalized = "UDP"
    End Sub

    Private Sub txtSoundOfSaf_Leave(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            Exit Sub
        End If
        _settings.SoundOfSafPath = txtSoundOfSaf.Text.Trim()
        SaveSettingsToDisk()
    End Sub

    ''' <summary>
    ''' The recording root and everything built on it depend on the network host, so leaving this
    ''' field with a changed value rebuilds the call manager as well as saving. Leaving it unchanged
    ''' keeps the phone and its call as they are.
    ''' </summary>
    Private Sub txtNetwork_Leave(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            Exit Sub
        End If
        If txtNetwork.Text.Trim() = _settings.NetworkAddress Then
            Exit Sub
        End If
        _settings.NetworkAddress = txtNetwork.Text.Trim()
        ' A blank address is still saved, but AdressNetwork keeps its previous value, so the
        ' rebuilt recording root uses the last non-blank host.
        If Not String.IsNullOrWhiteSpace(_settings.NetworkAddress) Then
            AdressNetwork = _settings.NetworkAddress
        End If
        SaveSettingsToDisk()
        InitializeFromSettings()
    End Sub

    ''' <summary>
    ''' Each feature check box writes its value straight into the profile and saves it,
    ''' independently of the Save button. OnIncomingCallReceived reads the boxes themselves, so
    ''' their current state takes effect on the next call.
    ''' </summary>
    Private Sub chposhtibaniLevel_CheckedChanged(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            Exit Sub
        End If
        _settings.PoshtibaniLevelEnabled = chposhtibaniLevel.Checked
        SaveSettingsToDisk()
    End Sub

    Private Sub chNazarsanji_CheckedChanged(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            Exit Sub
        End If
        _settings.SurveyOnExternalEnabled = chNazarsanji.Checked
        SaveSettingsToDisk()
    End Sub

    Private Sub chAuto314_CheckedChanged(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            Exit Sub
        End If
        _settings.Auto314Enabled = chAuto314.Checked
        SaveSettingsToDisk()
    End Sub

    Private Sub chAutoAnswerSaf_CheckedChanged(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            Exit Sub
        End If
        _settings.AutoAnswerSafEnabled = chAutoAnswerSaf.Checked
        SaveSettingsToDisk()
    End Sub

    ''' <summary>
    ''' Switching transport raises CheckedChanged on both radios. The one being unchecked exits
    ''' early, so the profile is saved once with the new choice.
    ''' </summary>
    Private Sub rdSipTransport_CheckedChanged(sender As Object, e As EventArgs)
        If _settings Is Nothing Then
            Exit Sub
        End If

        Dim radioButton = TryCast(sender, RadioButton)
        If radioButton Is Nothing OrElse Not radioButton.Checked Then
            Exit Sub
        End If

        _settings.SipTransportProtocol = GetSelectedSipTransportProtocol()
        SaveSettingsToDisk()
    End Sub

    Private Sub btnToggleSettings_Click(sender As Object, e As EventArgs)
        SetSettingsPanelVisible(Not panelSettings.Visible, True)
    End Sub

    ''' <summary>
    ''' Showing the panel adds the stored panel height to the client height, hiding it subtracts
    ''' that height, and then the matching minimum size is applied. Example: a client height of 650
    ''' with a 250 panel collapses to 400 and reopens to 650. A result of 0 or less leaves the
    ''' height unchanged, and a call that matches the current visibility does nothing.
    ''' </summary>
    Private Sub SetSettingsPanelVisible(visible As Boolean, adjustSize As Boolean)
        If panelSettings Is Nothing Then
            Exit Sub
        End If
        If panelSettings.Visible = visible Then
            Exit Sub
        End If
        panelSettings.Visible = visible
        _settingsPanelVisible = visible
        btnToggleSettings.Text = If(visible, "بستن تنظیمات", "تنظیمات")
        If adjustSize Then
            Dim heightDelta As Integer = If(visible, _settingsPanelExpandedHeight, -_settingsPanelExpandedHeight)
            Dim newHeight As Integer = Me.ClientSize.Height + heightDelta
            If newHeight > 0 Then
                Me.ClientSize = New Size(Me.ClientSize.Width, newHeight)
            End If
            ' The minimum size changes with the panel, so the collapsed window can shrink below
            ' the expanded minimum and the expanded window can't be squeezed over the panel.
            Me.MinimumSize = If(visible, _expandedMinimumSize, _collapsedMinimumSize)
        End If
    End Sub

    ''' <summary>
    ''' Opens the level-support window modally on the current profile and disposes it afterwards.
    ''' btnLevelSupportApi opens the same window modelessly.
    ''' </summary>
    Private Sub btnLevelSupport_Click(sender As Object, e As EventArgs)
        Dim frm As New frmlevelsupport(_settings)
        frm.ShowDialog(Me)
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the level and customer code for a phone number, using frmlevelsupport's lookup
    ''' without showing that form. Only the last 10 digits are used, with a leading "%". Missing
    ''' settings, blank or digitless input, a blank level or any exception give "unknow", and the
    ''' code is kept when the lookup returned one.
    ''' </summary>
    Public Function levelsupport(tell As String) As Tuple(Of String, String)
        If _settings Is Nothing OrElse String.IsNullOrWhiteSpace(tell) Then
            Return Tuple.Create("unknow", String.Empty)
        End If

        Try
            Dim frm As New frmlevelsupport(_settings)

            Dim normalized As String = CorrectPhone(tell)
            If String.IsNullOrWhiteSpace(normalized) Then
                Return Tuple.Create("unknow", String.Empty)
            End If
            Dim result As Tuple(Of String, String) = frm.GetLevelAndCodeByMobile($"%{normalized}")
            If String.IsNullOrWhiteSpace(result.Item1) Then
                Return Tuple.Create("unknow", result.Item2)
            End If
            Return result
        Catch ex As Exception
            LogInfo($"Level support lookup failed: {ex.Message}")
        End Try

        Return Tuple.Create("unknow", String.Empty)
    End Function

    ''' <summary>
    ''' Keeps digits only and, when there are more than 10, the last 10; for example, "+98 912 123
    ''' 4567" gives "9121234567". Shorter numbers are returned whole, and blank input gives an empty
    ''' string.
    ''' </summary>
    Public Function CorrectPhone(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If
        Dim digitsOnly As New StringBuilder()
        For Each ch As Char In value
            If Char.IsDigit(ch) Then
                digitsOnly.Append(ch)
            End If
        Next
        Dim trimmed = digitsOnly.ToString()
        If trimmed.Length > 10 Then
            Return trimmed.Substring(trimmed.Length - 10)
        End If
        Return trimmed
    End Function

    ''' <summary>
    ''' When the text equals this exact value, the four feature check boxes appear and recording
    ''' download is enabled. Other text doesn't hide them again.
    ''' </summary>
    Private Sub txtPassSetting_TextChanged(sender As Object, e As EventArgs) Handles txtPassSetting.TextChanged
        If txtPassSetting.Text = "<SETTINGS_PASSWORD>" Then
            chNazarsanji.Visible = True
            chAuto314.Visible = True
            chposhtibaniLevel.Visible = True
            chAutoAnswerSaf.Visible = True
            btnDownloadRecording.Enabled = True

        End If

    End Sub


    Private Sub btnLevelSupportApi_Click(sender As Object, e As EventArgs) Handles btnLevelSupportApi.Click
        Dim frm As New frmlevelsupport(_settings)
        frm.Show()
    End Sub

    ''' <summary>
    ''' Call doubles as Answer: a ringing incoming call is answered and nothing is dialled.
    ''' Otherwise the trimmed dial-box text is dialled, after checks for an empty number and for
    ''' missing services.
    ''' </summary>
    Private Async Sub btnCall_Click(sender As Object, e As EventArgs)
        If _callManager IsNot Nothing AndAlso _callManager.HasPendingIncomingCall Then
            LogInfo("Answer incoming call requested")
            Await _callManager.AnswerIncomingAsync()
            Exit Sub
        End If
        Dim number As String = txtDialNumber.Text.Trim()
        If String.IsNullOrWhiteSpace(number) Then
            MessageBox.Show("شماره تماس را وارد کنید.", "بدون شماره", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        LogInfo($"Dial requested: {number}")
        If _callManager Is Nothing Then
            MessageBox.Show("ابتدا تنظیمات را ذخیره کنید.", "تنظیمات SIP", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Await _callManager.DialAsync(number)
    End Sub

    ''' <summary>
    ''' The hangup action depends on the call. A ringing, unanswered call is blind-transferred to
    ''' 314. An answered call to a longer number goes to the survey on 999 when the survey box is
    ''' checked. Anything else is hung up. Each path stops the ringback and resets the number label
    ''' to "-".
    ''' </summary>
    Private Async Sub btnHangup_Click(sender As Object, e As EventArgs)
        If _callManager Is Nothing Then
            Exit Sub
        End If

        If _callManager.HasPendingIncomingCall Then
            LogInfo("Incoming call hangup pressed before answer; transferring to 314")
            Await _callManager.TransferBlindAsync("314")
            _ringbackTimer?.Stop()
            lblIncomingNumber.Text = "-"
            Exit Sub
        End If

        Dim activeNumber As String = _callManager.ActiveCallNumber
        ' Numbers of 1 to 4 characters skip the survey. For example, "1000" is simply hung up,
        ' while "09121234567" with the survey box checked is sent to 999.
        Dim isShortNumber As Boolean = activeNumber.Length > 0 AndAlso activeNumber.Length < 5
        If Not isShortNumber AndAlso chNazarsanji.Checked AndAlso Not String.IsNullOrWhiteSpace(activeNumber) Then
            LogInfo("Survey transfer requested (999) from hangup")
            Await _callManager.TransferBlindAsync("999")
            _ringbackTimer?.Stop()
            lblIncomingNumber.Text = "-"
            Exit Sub
        End If

        LogInfo("Hangup requested")
        _callManager?.Hangup()
        _ringbackTimer?.Stop()
        lblIncomingNumber.Text = "-"
    End Sub

    ''' <summary>
    ''' A numeric Tag on the Transfer button is used as the target without asking. Otherwise the
    ''' user is prompted with "1" as the default, and cancelling or a blank entry aborts.
    ''' </summary>
    Private Async Sub btnTransfer_Click(sender As Object, e As EventArgs)
        Dim targetExtension As String
        If Not IsNumeric(btnTransfer.Tag) Then
            If _callManager Is Nothing Then
                MessageBox.Show("ابتدا تنظیمات را ذخیره کنید.", "تنظیمات SIP", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            targetExtension = InputBox("شماره داخلی مقصد را وارد کنید:", "انتقال تماس", "1")
            If String.IsNullOrWhiteSpace(targetExtension) Then
                Exit Sub
            End If
        Else
            targetExtension = btnTransfer.Tag
        End If

        LogInfo($"Transfer requested to {targetExtension}")
        Await _callManager.TransferAsync(targetExtension)
    End Sub

    ''' <summary>
    ''' The survey button transfers to 999, except that an active number of exactly four characters
    ''' is hung up instead.
    ''' </summary>
    Private Async Sub btnSurvey_Click(sender As Object, e As EventArgs)
        If _callManager Is Nothing Then
            MessageBox.Show("SIP settings are not loaded.", "Survey", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim activeNumber As String = _callManager.ActiveCallNumber
        If activeNumber.Length = 4 Then
            _callManager.Hangup()
            Exit Sub
        End If
        LogInfo("Survey transfer requested (999)")
        Await _callManager.TransferBlindAsync("999")
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. It shows the number, then applies at most one automatic mode, checked
    ''' in this order: SAF auto-answer, level-based routing, then answer-and-transfer to 314. With
    ''' no box checked, the call is left ringing for the user.
    ''' </summary>
    Private Async Sub OnIncomingCallReceived(sender As Object, number As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() OnIncomingCallReceived(sender, number))
            Exit Sub
        End If

        lblIncomingNumber.Text = number
        txtDialNumber.Focus()

        If chAutoAnswerSaf.Checked AndAlso _callManager IsNot Nothing Then
            ' SaveDials runs on a pool thread here so the database insert doesn't delay answering.
            ' In the 314 branch it runs on the UI thread after the transfer.
            Task.Run(Sub() SaveDials(number))
            Await HandleAutoAnswerSafIncomingAsync(number)
        ElseIf chposhtibaniLevel.Checked AndAlso _callManager IsNot Nothing Then
            Await HandlePoshtibaniIncomingAsync(number)
        ElseIf chAuto314.Checked AndAlso _callManager IsNot Nothing Then
            Await _callManager.AnswerIncomingAsync()
            Await _callManager.TransferBlindAsync("314")
            SaveDials(number)
        End If
    End Sub

    ''' <summary>
    ''' The caption follows the manager's hold state after the toggle completes, not the state that
    ''' was requested.
    ''' </summary>
    Private Async Sub btnHold_Click(sender As Object, e As EventArgs)
        If _callManager Is Nothing Then
            MessageBox.Show("SIP settings are not loaded.", "Hold", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Await _callManager.ToggleHoldAsync()
        btnHold.Text = If(_callManager.IsOnHold, "Resume", "Hold")
    End Sub

    ''' <summary>
    ''' Only clicks on the Call button column of a data row count; header clicks have RowIndex -1.
    ''' The logged number is normalised with NormalizeMobile and placed in the dial box before
    ''' dialling.
    ''' </summary>
    Private Async Sub dgvCallLog_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse dgvCallLog.Columns(e.ColumnIndex).Name <> "CallButton" Then
            Exit Sub
        End If
        Dim record = TryCast(dgvCallLog.Rows(e.RowIndex).DataBoundItem, CallRecord)
        If record Is Nothing Then
            Exit Sub
        End If
        Dim number As String = NormalizeMobile(record.PhoneNumber)

        txtDialNumber.Text = number
        Await _callManager.DialAsync(number)
    End Sub

    ''' <summary>
    ''' Shortcut buttons act on the current call. A ringing call is answered first, then any active
    ''' or held call is blind-transferred to the extension; with no call, the extension is dialled.
    ''' A click while a call is ringing therefore answers it and transfers it at once.
    ''' </summary>
    Private Async Sub ExtensionButton_Click(sender As Object, e As EventArgs)
        Dim button = TryCast(sender, Button)
        Dim extension As String = TryCast(button?.Tag, String)
        If String.IsNullOrWhiteSpace(extension) OrElse _callManager Is Nothing Then
            Exit Sub
        End If

        If _callManager.HasPendingIncomingCall Then
            Await _callManager.AnswerIncomingAsync()
        End If

        If _callManager.IsOnHold OrElse Not String.IsNullOrWhiteSpace(_callManager.ActiveCallNumber) Then
            LogInfo($"Transfer requested to {extension}")
            Await _callManager.TransferBlindAsync(extension)
            Exit Sub
        End If

        txtDialNumber.Text = extension
        Await _callManager.DialAsync(extension)
    End Sub

    ''' <summary>
    ''' SAF mode reads the audio path from the text box and checks the file before answering, so a
    ''' blank or missing path leaves the call ringing. After answering, it plays the file. The
    ''' Finally block hangs up whether playback succeeded or failed, but only if the call is still
    ''' active then.
    ''' </summary>
    Private Async Function HandleAutoAnswerSafIncomingAsync(number As String) As Task
        If _callManager Is Nothing Then
            Exit Function
        End If

        Dim filePath As String = txtSoundOfSaf.Text.Trim()
        If String.IsNullOrWhiteSpace(filePath) Then
            LogInfo($"SAF auto answer skipped for {number}: no audio file configured.")
            Exit Function
        End If
        If Not IO.File.Exists(filePath) Then
            LogInfo($"SAF auto answer skipped for {number}: audio file not found at {filePath}.")
            Exit Function
        End If

        Await _callManager.AnswerIncomingAsync()
        ' Answering may fail, or the caller may already have gone, so an active incoming call with
        ' a number is taken as proof that the call is live.
        Dim answeredCall As Boolean = _callManager IsNot Nothing AndAlso
                                      String.Equals(_callManager.ActiveCallDirection, "Incoming", StringComparison.OrdinalIgnoreCase) AndAlso
                                      Not String.IsNullOrWhiteSpace(_callManager.ActiveCallNumber)
        If Not answeredCall Then
            LogInfo($"SAF auto answer did not connect for incoming call {number}.")
            Exit Function
        End If
        Try
            LogInfo($"SAF auto answer playing file for incoming call {number}: {filePath}")
            Await _callManager.PlayAudioFileAsync(filePath)

        Catch ex As Exception
            LogInfo($"SAF auto answer playback failed: {ex.Message}")
        Finally
            Dim shouldHangup As Boolean = _callManager IsNot Nothing AndAlso
                                          String.Equals(_callManager.ActiveCallDirection, "Incoming", StringComparison.OrdinalIgnoreCase) AndAlso
                                          Not String.IsNullOrWhiteSpace(_callManager.ActiveCallNumber)
            If shouldHangup Then
                LogInfo($"SAF auto answer hangup after playback for incoming call {number}.")
                _callManager.Hangup()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Level routing answers the call, looks up the caller's level, plays the matching greeting
    ''' from the voiceMaster folder on the recordings share, then blind-transfers. vip and noghre go
    ''' to 1000; bronz, expire and any other value, including "unknow", go to 313. A missing or
    ''' failing audio file is only logged, and the transfer still happens.
    ''' </summary>
    Private Async Function HandlePoshtibaniIncomingAsync(number As String) As Task
        If _callManager Is Nothing Then
            Exit Function
        End If

        Await _callManager.AnswerIncomingAsync()
        Dim kasbokar = TypeOfPoshtibani(number)
        ' The level match ignores case and surrounding spaces, so " VIP " selects the vip case,
        ' and a Nothing level falls to Case Else.
        Dim NoeKasbokar = If(kasbokar, String.Empty).Trim.ToLowerInvariant()
        Dim audio_path As String = Nothing
        Dim extensionNumber As String = Nothing
        Select Case NoeKasbokar

            Case "vip"
                audio_path = $"\\{AdressNetwork}\recordCall\voiceMaster\vip.wav"
                extensionNumber = "1000"
            Case "noghre"
                audio_path = $"\\{AdressNetwork}\recordCall\voiceMaster\noghre.wav"
                extensionNumber = "1000"
            Case "bronz"
                audio_path = $"\\{AdressNetwork}\recordCall\voiceMaster\broonz.wav"
                extensionNumber = "313"
            Case "expire"
                audio_path = $"\\{AdressNetwork}\recordCall\voiceMaster\expire.wav"
                extensionNumber = "313"
            Case Else
                audio_path = $"\\{AdressNetwork}\recordCall\voiceMaster\unKnow.wav"
                extensionNumber = "313"
        End Select

        If String.IsNullOrWhiteSpace(audio_path) = False Then
            Try
                If IO.File.Exists(audio_path) Then
                    Await _callManager.PlayAudioFileAsync(audio_path)
                Else
                    LogInfo($"Poshtibani audio not found: {audio_path}")
                End If
            Catch ex As Exception
                LogInfo($"Poshtibani audio play failed: {ex.Message}")
            End Try
        End If
        If String.IsNullOrWhiteSpace(extensionNumber) = False Then
            Await _callManager.TransferBlindAsync(extensionNumber)
        End If

    End Function

End Class
