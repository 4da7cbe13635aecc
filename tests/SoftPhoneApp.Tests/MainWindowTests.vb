Imports System.IO
Imports System.Reflection

''' <summary>Jobs of the main window that need no far end: settings, profiles, panels, history, extensions.</summary>
Public Class MainWindowTests
    Private Function Text(form As Form, name As String) As TextBox
        Return Field(Of TextBox)(form, name)
    End Function

    ''' <summary>
    ''' Reads a user's profile back from its JSON file in the base directory, to check what was
    ''' actually written to disk.
    ''' </summary>
    Private Function Saved(user As String) As SoftPhoneSettings
        Return New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of SoftPhoneSettings)(File.ReadAllText(Path.Combine(BaseDir, $"settings_{user}.json")))
    End Function

    ''' <summary>
    ''' Calls a private handler by name with the form as sender and empty event arguments, for
    ''' handlers that no public control action reaches.
    ''' </summary>
    Private Sub Invoke(form As Form, handlerName As String)
        form.GetType().GetMethod(handlerName, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {form, EventArgs.Empty})
    End Sub

    ''' <summary>Jobs 2, 23 and 27: the settings panel, its password, typing into its boxes, Save's checks and the boxes that save at once.</summary>
    <Fact>
    Public Sub SaveSettingsChecksTheFieldsAndOptionsSaveAtOnce()
        ' The 7202 profile file is deleted first, so the later existence checks show that this
        ' test wrote it.
        File.Delete(Path.Combine(BaseDir, "settings_7202.json"))
        Dim form = OpenMainWindow(NewSettings("7201", 5172))
        Try
            Dim toggle = Field(Of ToolStripButton)(form, "btnToggleSettings")
            Dim panel = Field(Of Panel)(form, "panelSettings")
            Assert.False(panel.Visible)
            toggle.PerformClick()
            Assert.True(panel.Visible)
            Assert.Equal("بستن تنظیمات", toggle.Text)

            ' The option box is hidden until the settings password is typed; typing it shows the
            ' box and enables the recording download button.
            Dim auto314 = Field(Of CheckBox)(form, "chAuto314")
            Assert.False(auto314.Visible)
            Text(form, "txtPassSetting").Text = "<SETTINGS_PASSWORD>"
            Assert.True(auto314.Visible AndAlso Field(Of Button)(form, "btnDownloadRecording").Enabled)

            ' Digits typed into the settings boxes stay there instead of going to the dial box.
            For Each box In {"txtSipServer", "txtSipPassword", "txtDatabaseServer", "txtDatabaseName", "txtDatabaseUser", "txtDatabasePassword", "txtIncomingRingTone", "txtSoundOfSaf"}
                ' The key handler depends on the active control, so each box is made active before
                ' a digit key press is sent; Handled staying false means the key is left to that
                ' box.
                form.ActiveControl = Text(form, box)
                Dim typed As New KeyPressEventArgs("5"c)
                form.GetType().GetMethod("Form1_KeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {form, typed})
                Assert.False(typed.Handled, box)
            Next
            ' Because no key was taken over, the dial box stays empty.
            Assert.Equal("", Text(form, "txtDialNumber").Text)

            Messages.Clear()
            ' An empty SIP server is refused before the other fields are checked.
            Text(form, "txtSipServer").Text = ""
            Click(form, "btnSaveSettings")
            Assert.Contains("SIP settings are required.", Messages.Last())
            Text(form, "txtSipServer").Text = "127.0.0.1"
            Text(form, "txtSipUser").Text = "7202"
            ' 70000 is above 65535, the highest port number, so it is refused and nothing is
            ' written to disk.
            Text(form, "txtSipLocalPort").Text = "70000"
            Click(form, "btnSaveSettings")
            Assert.Contains("Invalid local SIP port.", Messages.Last())
            Assert.False(File.Exists(Path.Combine(BaseDir, "settings_7202.json")))
            ' The same local port as the running phone, as every profile made from the defaults has.
            Text(form, "txtSipLocalPort").Text = "5172"
            Click(form, "btnSaveSettings")
            Assert.Contains("Settings saved.", Messages.Last())
            Assert.Equal(5172, Saved("7202").SipLocalPort)
            ' A successful save also writes the saved profile's path into settings_last.txt.
            Assert.EndsWith("settings_7202.json", File.ReadAllText(Path.Combine(BaseDir, "settings_last.txt")))
            Assert.True(Registered(form))

            ' These three changes are made without pressing Save, and only the ring tone box's
            ' Leave handler is run, yet the reread profile must hold all three, so the check box
            ' and radio button must save on change.
            auto314.Checked = True
            Field(Of RadioButton)(form, "rdTCP").Checked = True
            Text(form, "txtIncomingRingTone").Text = "/tmp/ring.wav"
            Invoke(form, "txtIncomingRingTone_Leave")
            Dim profile = Saved("7202")
            Assert.True(profile.Auto314Enabled)
            Assert.Equal("TCP", profile.SipTransportProtocol)
            Assert.Equal("/tmp/ring.wav", profile.IncomingRingTonePath)

            ' A second click on the toggle hides the panel again.
            toggle.PerformClick()
            Assert.False(panel.Visible)
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Job 3: the Profiles menu lists the saved profiles and loading one (same local port)
    ''' re-initializes the phone; the replaced phone is unhooked, and leaving the unchanged network
    ''' box keeps the new one.
    ''' </summary>
    <Fact>
    Public Sub ProfilesMenuLoadsAnotherProfile()
        ' The second profile uses the same local port as the running one, so loading it can reuse
        ' that port.
        WriteProfile(NewSettings("7302", 5182))
        Dim form = OpenMainWindow(NewSettings("7301", 5182))
        Try
            ' The drop-down is opened so its items are built from the saved profiles; the 7302
            ' item is matched by its exact text.
            Dim menu = Field(Of ToolStripMenuItem)(form, "profilesToolStripMenuItem")
            menu.ShowDropDown()
            Dim item = menu.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "settings_7302")
            ' The phone object in use is kept from before the load, so the test can later check
            ' that it no longer reports to the window.
            Dim previous = Field(Of CallManager)(form, "_callManager")
            item.PerformClick()
            Assert.Equal("7302", Text(form, "txtSipUser").Text)
            Assert.EndsWith("settings_7302.json", File.ReadAllText(Path.Combine(BaseDir, "settings_last.txt")))
            Assert.True(Registered(form))
            ' The replaced phone no longer reports to the window.
            previous.SetPaused(True)
            Assert.NotEqual("Phone paused", Field(Of Label)(form, "lblPhoneStatus").Text)
            ' Leaving the network box unchanged keeps the phone as it is.
            Dim current = Field(Of CallManager)(form, "_callManager")
            ' Leaving the network box with its value unchanged must keep the same phone object,
            ' checked by reference.
            Invoke(form, "txtNetwork_Leave")
            Assert.Same(current, Field(Of CallManager)(form, "_callManager"))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Job 11: Disable ends a call and closes its recording, and unregisters (the PBX answers a call
    ''' to the user with 404); Enable registers again.
    ''' </summary>
    <Fact>
    Public Sub DisableAndEnableThePhone()
        Dim form = OpenMainWindow(NewSettings("7401", 5192))
        Try
            Assert.True(Registered(form))
            ' Disabled during a call, the phone hangs up and closes the call's recording.
            SippPeer.Register("7402", 5194)
            Using callee As New SippPeer("uas", "7402", 5194)
                Text(form, "txtDialNumber").Text = "7402"
                Click(form, "btnCall")
                Assert.True(Pump(Function() Field(Of Label)(form, "lblPhoneStatus").Text = "Call connected", 8000))
                ' The recording's path is taken while the call is live, so the file can be opened
                ' after Disable ends the call.
                Dim recording = Field(Of RecordingManager)(form, "_recordingManager").CurrentFilePath
                Click(form, "btnDisable")
                Assert.True(callee.Succeeded(5000), callee.Errors)
                ' The file is opened with ReadWrite sharing so it can be read even if it is still
                ' held open; a non-zero data length shows the header counts the recorded audio.
                Using reader As New NAudio.Wave.WaveFileReader(New FileStream(recording, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    Assert.True(reader.Length > 0, "the recording's header counts no audio")
                End Using
            End Using
            Assert.Equal("Enable", Field(Of Button)(form, "btnDisable").Text)
            Assert.Contains("Disabled", Field(Of Label)(form, "lblConnectionStatus").Text)
            ' With the phone disabled, a caller to 7401 must get a 404 among the status lines the
            ' peer received.
            Using caller As New SippPeer("uac_cancel", "09127401001", 5193, toUser:="7401")
                Assert.True(caller.Succeeded(5000), caller.Errors)
                Assert.Contains(caller.Received("SIP/2.0"), Function(m) m.StartsWith("SIP/2.0 404"))
            End Using
            Click(form, "btnDisable")
            Assert.Equal("Disable", Field(Of Button)(form, "btnDisable").Text)
            Assert.True(Registered(form))
            ' Once the phone is enabled again, the caller waits 200 ms and then cancels, so the
            ' ringing call ends with 487, which shows the phone is reachable.
            Using caller As New SippPeer("uac_cancel", "09127401001", 5193, toUser:="7401", pauseMs:=200)
                Assert.True(caller.Succeeded(5000), caller.Errors)
                Assert.Contains(caller.Received("SIP/2.0"), Function(m) m.StartsWith("SIP/2.0 487"))
            End Using
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>Jobs 14 and 15: the history grid's filters, and Download recording handing the file to Explorer.</summary>
    <Fact>
    Public Sub HistoryFiltersAndDownloadRecording()
        Dim settings = NewSettings("7501", 5202)
        Dim logger As New DatabaseLogger(settings)
        ' Both extensions' log rows are cleared, then one outgoing call with a recording and one
        ' incoming call without one are logged, so each filter below leaves one row.
        Sql("DELETE FROM dbo.CallLogs WHERE ExtensionNumber IN ('7501', '7502')")
        Dim recording = Path.Combine(BaseDir, "call_7501.wav")
        ' A file holding only "RIFF" is enough, because the test checks only which path is handed
        ' on.
        File.WriteAllText(recording, "RIFF")
        logger.LogCall(New CallRecord With {.PhoneNumber = "09127501001", .Direction = "Outgoing", .ExtensionNumber = "7501",
                       .StartTime = DateTime.Now.AddMinutes(-1), .EndTime = DateTime.Now, .DurationSeconds = 60, .RecordingPath = recording})
        logger.LogCall(New CallRecord With {.PhoneNumber = "09357501002", .Direction = "Incoming", .ExtensionNumber = "7502",
                       .StartTime = DateTime.Now, .EndTime = DateTime.Now, .DurationSeconds = 0})

        Dim form = OpenMainWindow(settings)
        Try
            Dim grid = Field(Of DataGridView)(form, "dgvCallLog")
            ' The filter is part of 09127501001 without its leading 0 and last digit, so the
            ' number filter matches by contained text and leaves only that row.
            Text(form, "txtFilterNumber").Text = "912750100"
            Click(form, "btnRefreshLogs")
            Assert.Equal(1, grid.Rows.Count)
            Text(form, "txtFilterNumber").Text = ""
            Text(form, "txtFilterExtension").Text = "7502"
            Click(form, "btnRefreshLogs")
            Assert.Equal({"09357501002"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, CallRecord).PhoneNumber))

            ' Job 5: the Call column dials the logged number normalised with the leading 9.
            SippPeer.Register("909357501002", 5250)
            Using callee As New SippPeer("uas_bye", "909357501002", 5250, pauseMs:=300)
                form.GetType().GetMethod("dgvCallLog_CellContentClick", BindingFlags.Instance Or BindingFlags.NonPublic).
                    Invoke(form, {grid, New DataGridViewCellEventArgs(grid.Columns("CallButton").Index, 0)})
                Assert.True(callee.Succeeded(8000), callee.Errors)
            End Using

            ' Download recording needs the settings panel opened with the password typed; the grid
            ' still shows only the 7502 call, which has no recording, so only a message appears.
            Toggle(form)
            Text(form, "txtPassSetting").Text = "<SETTINGS_PASSWORD>"
            Messages.Clear()
            Click(form, "btnDownloadRecording")
            Assert.Contains("هیچ ضبطی مشخص نشده", Messages.Last())

            Text(form, "txtFilterExtension").Text = "7501"
            Click(form, "btnRefreshLogs")
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CType(r.DataBoundItem, CallRecord).PhoneNumber = "09127501001").Cells(0)
            ' The path handed to Explorer is expected in the file named by SOFTPHONE_EXPLORER_LOG;
            ' the test waits up to 10 seconds for a complete line ending in a line feed, then
            ' compares it with the recording's path.
            Dim explorerLog = Path.Combine(BaseDir, "explorer.log")
            File.Delete(explorerLog)
            Environment.SetEnvironmentVariable("SOFTPHONE_EXPLORER_LOG", explorerLog)
            Environment.CurrentDirectory = BaseDir
            Click(form, "btnDownloadRecording")
            Assert.True(Pump(Function() File.Exists(explorerLog) AndAlso File.ReadAllText(explorerLog).EndsWith(vbLf), 10000))
            Assert.Equal(recording, File.ReadAllText(explorerLog).Trim())
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Clicks the settings toggle, which opens the panel when it is closed.
    ''' </summary>
    Private Sub Toggle(form As Form)
        Field(Of ToolStripButton)(form, "btnToggleSettings").PerformClick()
    End Sub

    ''' <summary>Job 16: Manage edits the list; entries with an extension become buttons, also after a restart.</summary>
    <Fact>
    Public Sub ManageExtensionsMakesButtons()
        Dim form = OpenMainWindow(NewSettings("7601", 5212))
        Try
            Dim shown As Form = Nothing
            ' The Manage dialog is shown modally, so its grid is filled from this handler while it
            ' is open: three entries, one without an extension, then Save closes it.
            DialogHandler = Sub(dialog)
                                shown = dialog
                                Dim grid = Field(Of DataGridView)(dialog, "dgvExtensions")
                                grid.Rows.Clear()
                                grid.Rows.Add("Sales", "7611")
                                grid.Rows.Add("Support", "7612")
                                grid.Rows.Add("Nobody", "")
                                Field(Of Button)(dialog, "btnSave").PerformClick()
                            End Sub
            Field(Of Button)(form, "_btnManageExtensions").PerformClick()
            ' The dialog must be disposed after it closes, not only hidden.
            Assert.True(shown.IsDisposed)
            Dim flow = Field(Of FlowLayoutPanel)(form, "_extensionsFlow")
            ' Only the two entries with an extension become buttons, each holding its extension in
            ' Tag and kept in list order, while the store keeps all three entries.
            Assert.Equal({"7611", "7612"}, flow.Controls.Cast(Of Control)().Select(Function(b) CStr(b.Tag)))
            Assert.Equal(3, LocalExtensionStore.Load().Count)
        Finally
            form.Close()
        End Try
        SippPeer.Register("7611", 5251)
        ' A second window for the same user on a new local port must rebuild the two buttons from
        ' the stored list.
        Dim restarted = OpenMainWindow(NewSettings("7601", 5213))
        Try
            Dim buttons = Field(Of FlowLayoutPanel)(restarted, "_extensionsFlow").Controls
            Assert.Equal(2, buttons.Count)
            ' Job 5: while idle, an extension button dials its extension.
            Assert.True(Registered(restarted))
            Using callee As New SippPeer("uas_bye", "7611", 5251, pauseMs:=300)
                ' The first button is for 7611, which the peer registered and then answers.
                CType(buttons(0), Button).PerformClick()
                Assert.True(callee.Succeeded(8000), callee.Errors)
            End Using
        Finally
            restarted.Close()
        End Try
    End Sub

    ''' <summary>A profile without a database server: start-up and the history grid say so.</summary>
    <Fact>
    Public Sub IncompleteDatabaseSettingsAreReported()
        Dim settings = NewSettings("7702", 5223)
        ' A blank database server must make start-up report incomplete database settings in the
        ' call-status label and make the history load fail with a message.
        settings.DatabaseServer = ""
        Messages.Clear()
        Dim form = OpenMainWindow(settings)
        Try
            Assert.Contains("تنظیمات پایگاه‌داده کامل نیست", Field(Of Label)(form, "lblCallStatus").Text)
            Assert.Contains(Messages, Function(m) m.Contains("Load call history failed"))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>Jobs 17 and 18 open the level-support form; job 24's hot key message brings the window back.</summary>
    <Fact>
    Public Sub SecondLevelSupportButtonAndHotKey()
        Dim form = OpenMainWindow(NewSettings("7701", 5222))
        Try
            ' The second button opens a non-modal form, found as the one open level-support form
            ' that was not open before the click.
            Dim before = Application.OpenForms.OfType(Of frmlevelsupport)().ToList()
            Click(form, "btnLevelSupportApi")
            Dim opened = Application.OpenForms.OfType(Of frmlevelsupport)().Except(before).Single()
            opened.Close()
            ' The first level-support button's modal dialog is disposed once it closes.
            Dim dialogShown As Form = Nothing
            ' The first button's dialog is modal, so the handler closes it at once to let the
            ' click return.
            DialogHandler = Sub(dialog)
                                dialogShown = dialog
                                dialog.Close()
                            End Sub
            Click(form, "btnLevelSupport")
            Assert.True(dialogShown.IsDisposed)

            ' The window is minimised, then a built hot key message with wParam 1001 is passed
            ' straight to the private WndProc, and the window must return to normal state.
            form.WindowState = FormWindowState.Minimized
            Dim hotKey = Message.Create(form.Handle, &H312, New IntPtr(1001), IntPtr.Zero)
            form.GetType().GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {hotKey})
            Assert.Equal(FormWindowState.Normal, form.WindowState)
        Finally
            form.Close()
        End Try
    End Sub
End Class
