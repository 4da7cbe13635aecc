Imports System.Data
Imports System.IO

''' <summary>
''' Jobs 19 to 22 against sipp phones: the auto-dialer's run, and the options that answer an incoming
''' call by themselves (SAF queue sound, support-level routing, auto 314).
''' </summary>
Public Class RoutingTests
    Private Shared Function Phone(user As String, port As Integer) As Form1
        Dim form = OpenMainWindow(NewSettings(user, port))
        Assert.True(Registered(form), Field(Of Label)(form, "lblConnectionStatus").Text)
        Return form
    End Function

    Private Shared Function Dials(src As String) As Integer
        Return CInt(Sql($"SELECT COUNT(*) FROM DialsNew WHERE src = '{src}' AND dst = '314'").Rows(0)(0))
    End Function

    ''' <summary>Job 20: SAF answers, writes the dial row, plays the queue sound to its end and hangs up.</summary>
    <Fact>
    Public Sub AutoAnswerSafPlaysTheQueueSoundAndHangsUp()
        Sql("DELETE FROM DialsNew WHERE src = '9128101001'")
        Sql("DELETE FROM dbo.CallLogs WHERE ExtensionNumber = '8101'")
        Dim form = Phone("8101", 5401)
        Try
            Field(Of TextBox)(form, "txtSoundOfSaf").Text = Tone(Path.Combine(BaseDir, "saf.wav"))
            Field(Of CheckBox)(form, "chAutoAnswerSaf").Checked = True
            Using caller As New SippPeer("uac_wait", "09128101001", 5402, toUser:="8101")
                Assert.True(caller.Succeeded(15000), caller.Errors)
            End Using
            Assert.True(Pump(Function() Dials("9128101001") = 1, 5000))
            Dim duration = Function() Sql("SELECT DurationSeconds FROM dbo.CallLogs WHERE ExtensionNumber = '8101'").Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(0))).ToList()
            Assert.True(Pump(Function() duration().Count = 1, 5000))
            Assert.InRange(duration().Single(), 1, 3)
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Jobs 21 and 22: auto 314 transfers every caller to 314 and writes the dial row; support-level
    ''' routing transfers a vip caller to 1000 and one whose support has expired to 313.
    ''' </summary>
    <Fact>
    Public Sub Auto314AndSupportLevelRoutingTransferTheCaller()
        Sql("DELETE FROM DialsNew WHERE src = '9128102001'")
        Sql("DELETE FROM dbo.tblLevelSupport WHERE fldCodeMoshtari IN ('RT21', 'RT21X')")
        Sql("INSERT INTO dbo.tblLevelSupport (fldRowNo, fldCodeMoshtari, fldName, fldSemat, fldMobile, fldLevel) VALUES " &
            "(1, 'RT21', 'a', 'b', '09128102002', 'vip'), (1, 'RT21X', 'a', 'b', '09128102003', 'vip')")
        Sql("DELETE FROM almasaccounting.tblTamdid WHERE fldCodeMoshtari IN ('RT21', 'RT21X')")
        Sql("INSERT INTO almasaccounting.tblTamdid (fldCodeMoshtari, fldDateEngheza) VALUES ('RT21', 99991231), ('RT21X', 13000101)")
        Dim form = Phone("8102", 5403)
        Try
            Dim transferTarget = Function(callerNumber As String)
                                     Using caller As New SippPeer("uac_refer", callerNumber, 5404, toUser:="8102")
                                         Assert.True(caller.Succeeded(15000), caller.Errors)
                                         Return caller.Received("REFER").Single().Split({vbCrLf, vbLf}, StringSplitOptions.None).Single(Function(l) l.StartsWith("Refer-To:"))
                                     End Using
                                 End Function
            Field(Of CheckBox)(form, "chAuto314").Checked = True
            Assert.Equal("Refer-To: <sip:314@127.0.0.1>", transferTarget("09128102001"))
            Assert.True(Pump(Function() Dials("9128102001") = 1, 5000))

            Field(Of CheckBox)(form, "chAuto314").Checked = False
            Field(Of CheckBox)(form, "chposhtibaniLevel").Checked = True
            Tone("/tmp/softphone-test-share/recordCall/voiceMaster/vip.wav")
            Assert.Equal("Refer-To: <sip:1000@127.0.0.1>", transferTarget("09128102002"))
            Assert.Equal("Refer-To: <sip:313@127.0.0.1>", transferTarget("09128102003"))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Job 19: Start dials each pending target, plays the message and stores the digits pressed; Stop
    ''' and a new Start while the stopped run still ends its call leave the new run going.
    ''' </summary>
    <Fact>
    Public Sub AutoDialerCallsTheTargetsAndStoresTheDigits()
        Sql("DELETE FROM dbo.AutoDialTargets WHERE UserName = 'ad19run'")
        Sql("INSERT INTO dbo.AutoDialTargets (PhoneNumber, UserName, Faaliat, NoeFaaliat) VALUES ('8119', 'ad19run', 'x', 'y')")
        ' The dialer normalises 8119 to 908119 (leading 9, then 0), so that is the extension that answers.
        SippPeer.Register("908119", 5412)
        Dim form = Phone("8111", 5410)
        Dim bulk As BulkCallForm = Nothing
        Try
            Field(Of ToolStripMenuItem)(form, "autoDialerToolStripMenuItem").PerformClick()
            bulk = Application.OpenForms.OfType(Of BulkCallForm)().Last()
            Field(Of TextBox)(bulk, "txtPassword").Text = "YOUR_FILTER_PASSWORD"
            Field(Of TextBox)(bulk, "txtFilterUser").Text = "ad19run"
            Field(Of TextBox)(bulk, "txtAudioFile").Text = Tone(Path.Combine(BaseDir, "message.wav"))
            Using callee As New SippPeer("uas", "908119", 5412)
                Click(bulk, "btnStart")
                Assert.True(callee.Succeeded(30000), callee.Errors)
            End Using
            Dim target = Sql("SELECT DtmfValue, LastCallTime FROM dbo.AutoDialTargets WHERE UserName = 'ad19run'").Rows(0)
            Assert.Equal("#", CStr(target(0)))
            Assert.Equal(DateTime.Today, CDate(target(1)).Date)
            Assert.True(Pump(Function() Field(Of Button)(bulk, "btnStart").Enabled, 5000))

            ' Stop, then Start again while the stopped run still finishes its call: the new run calls
            ' all its targets.
            Sql("INSERT INTO dbo.AutoDialTargets (PhoneNumber, UserName, Faaliat, NoeFaaliat) VALUES ('8121', 'ad19run', 'x', 'y'), ('8122', 'ad19run', 'x', 'y')")
            SippPeer.Register("908121", 5414)
            SippPeer.Register("908122", 5418)
            SippPeer.Register("908123", 5422)
            Dim tones = 0
            Using stopped As New SippPeer("uas", "908123", 5422), first As New SippPeer("uas", "908121", 5414), second As New SippPeer("uas", "908122", 5418)
                Field(Of TextBox)(bulk, "txtTestCallNumber").Text = "8123"
                Click(bulk, "btnStart")
                AddHandler Field(Of List(Of CallManager))(bulk, "_workerManagers")(0).DtmfReceived, Sub(s, tone) tones += 1
                Assert.True(Pump(Function() tones = 1, 10000))
                PumpFor(2000)
                Click(bulk, "btnStop")
                Assert.True(stopped.Succeeded(5000), stopped.Errors)
                Field(Of TextBox)(bulk, "txtTestCallNumber").Text = ""
                Click(bulk, "btnStart")
                Assert.True(first.Succeeded(20000), first.Errors)
                Assert.True(second.Succeeded(20000), second.Errors)
            End Using
        Finally
            bulk?.Close()
            form.Close()
        End Try
    End Sub
End Class
