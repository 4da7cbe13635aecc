Imports System.Data
Imports System.IO
Imports System.Reflection
Imports System.Web.Script.Serialization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the program's forms as a user would: pumps the UI thread's messages, clicks private
''' controls, answers message boxes, input boxes and dialogs, and writes profiles beside the
''' program. The tests run inside the sandbox (stubs/sandbox.sh): kamailio on 127.0.0.1:5060,
''' MariaDB on 127.0.0.1:3306 (database, user and password "softphone").
''' </summary>
Public Module Ui
    Public ReadOnly BaseDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Property Messages As New List(Of String)
    Public Property InputBoxAnswer As String
    ''' <summary>Gets the next modal dialog that is neither a message box nor an input box.</summary>
    Public Property DialogHandler As Action(Of Form)
    Private _watcher As Timer
    Private _watcherThread As Threading.Thread
    Private _schemaReady As Boolean

    Public Function NewSettings(user As String, localPort As Integer) As SoftPhoneSettings
        Return New SoftPhoneSettings With {
            .SipServerIp = "127.0.0.1", .SipUsername = user, .SipPassword = "secret", .SipLocalPort = localPort,
            .DatabaseServer = "127.0.0.1", .DatabaseName = "softphone", .DatabaseUser = "softphone", .DatabasePassword = "softphone",
            .NetworkAddress = "tmp\softphone-test-share"}
    End Function

    ''' <summary>Writes a profile and the pointer to it, as Save settings does.</summary>
    Public Sub WriteProfile(settings As SoftPhoneSettings)
        Dim path = IO.Path.Combine(BaseDir, $"settings_{settings.SipUsername}.json")
        File.WriteAllText(path, New JavaScriptSerializer().Serialize(settings))
        File.WriteAllText(IO.Path.Combine(BaseDir, "settings_last.txt"), path)
    End Sub

    ''' <summary>Opens Form1 on this thread with the given profile loaded at start.</summary>
    Public Function OpenMainWindow(settings As SoftPhoneSettings) As Form1
        WriteProfile(settings)
        StartModalWatcher()
        Dim form As New Form1()
        form.Show()
        Pump(Function() form.IsHandleCreated, 5000)
        Return form
    End Function

    ''' <summary>True once the connection label shows a successful registration.</summary>
    Public Function Registered(form As Form) As Boolean
        Return Pump(Function() Field(Of Label)(form, "lblConnectionStatus").Text.Contains("ثبت‌نام موفق"), 8000)
    End Function

    ''' <summary>Processes window messages until the condition holds; False on timeout.</summary>
    Public Function Pump(condition As Func(Of Boolean), timeoutMs As Integer) As Boolean
        Dim clock = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        Loop While clock.ElapsedMilliseconds < timeoutMs
        Return condition()
    End Function

    Public Sub PumpFor(milliseconds As Integer)
        Pump(Function() False, milliseconds)
    End Sub

    ''' <summary>A private field, or a WithEvents control (compiled as a property).</summary>
    Public Function Field(Of T)(target As Object, name As String) As T
        Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim member = target.GetType().GetField(name, Flags)
        If member IsNot Nothing Then Return CType(member.GetValue(target), T)
        Return CType(target.GetType().GetProperty(name, Flags).GetValue(target), T)
    End Function

    Public Sub Click(form As Form, buttonName As String)
        Field(Of Button)(form, buttonName).PerformClick()
    End Sub

    ''' <summary>
    ''' Closes each message box the program opens (keeping its text in Messages), fills each input
    ''' box with InputBoxAnswer and hands other modal dialogs to DialogHandler, from a timer on this
    ''' thread that also ticks inside their modal loops.
    ''' </summary>
    Public Sub StartModalWatcher()
        If _watcher IsNot Nothing AndAlso _watcherThread Is Threading.Thread.CurrentThread Then Return
        _watcher?.Dispose()
        _watcherThread = Threading.Thread.CurrentThread
        _watcher = New Timer With {.Interval = 100}
        AddHandler _watcher.Tick,
            Sub()
                For Each open In Application.OpenForms.Cast(Of Form)().ToList()
                    Dim typeName = open.GetType().Name
                    If typeName.Contains("MessageBox") Then
                        Messages.Add(MessageText(open))
                        Dim yes = AllControls(open).OfType(Of Button)().FirstOrDefault(Function(b) b.DialogResult = DialogResult.Yes OrElse b.Text.Replace("&", "") = "Yes")
                        If yes IsNot Nothing Then yes.PerformClick() Else open.Close()
                    ElseIf typeName.Contains("InputBox") OrElse (open.GetType() Is GetType(Form) AndAlso open.Modal AndAlso open.AcceptButton IsNot Nothing) Then
                        ' Mono's InputBox is a plain modal Form with a text box and an accept button.
                        AllControls(open).OfType(Of TextBox)().First().Text = InputBoxAnswer
                        open.AcceptButton.PerformClick()
                    ElseIf open.Modal AndAlso DialogHandler IsNot Nothing Then
                        Dim handler = DialogHandler
                        DialogHandler = Nothing
                        handler(open)
                    End If
                Next
            End Sub
        _watcher.Start()
    End Sub

    ''' <summary>A message box's caption and text (Mono draws the text itself, so it is read from its fields).</summary>
    Private Function MessageText(box As Form) As String
        Dim texts = box.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
            Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(box)))
        Return box.Text & " | " & String.Join(" | ", texts)
    End Function

    Public Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>Runs SQL on the test database through the program's SQL client.</summary>
    Public Function Sql(statement As String) As DataTable
        If Not _schemaReady Then
            Call New DatabaseLogger(NewSettings("x", 1)).EnsureSchema()
            _schemaReady = True
        End If
        Using conn As New Microsoft.Data.SqlClient.SqlConnection(NewSettings("x", 1).GetSqlConnectionString())
            conn.Open()
            Using cmd As New Microsoft.Data.SqlClient.SqlCommand(statement, conn)
                Dim table As New DataTable()
                Using adapter As New Microsoft.Data.SqlClient.SqlDataAdapter(cmd)
                    adapter.Fill(table)
                End Using
                Return table
            End Using
        End Using
    End Function

    ''' <summary>Writes a one-second 8 kHz tone.</summary>
    Public Function Tone(filePath As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        Using writer As New NAudio.Wave.WaveFileWriter(filePath, New NAudio.Wave.WaveFormat(8000, 16, 1))
            For i = 0 To 7999
                writer.WriteSample(CSng(0.3 * Math.Sin(2 * Math.PI * 440 * i / 8000)))
            Next
        End Using
        Return filePath
    End Function
End Module
