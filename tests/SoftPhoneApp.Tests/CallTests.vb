Imports System.IO
Imports NAudio.Wave
Imports System.Reflection

''' <summary>Jobs that need a far end: calls out and in, hang-up, transfers, pause, hold, DTMF, playback.</summary>
Public Class CallTests
    Private Shared Function Calls(form As Form1) As CallManager
        Return Field(Of CallManager)(form, "_callManager")
    End Function

    Private Shared Function Connected(form As Form) As Boolean
        Return Pump(Function() Field(Of Label)(form, "lblPhoneStatus").Text = "Call connected", 8000)
    End Function

    Private Shared Function Idle(form As Form1) As Boolean
        Return Pump(Function() Calls(form).ActiveCallNumber = "" AndAlso Not Calls(form).HasPendingIncomingCall, 8000)
    End Function

    ''' <summary>Clears the phone status, so that Connected waits for this call's answer.</summary>
    Private Shared Sub Reset(form As Form)
        Field(Of Label)(form, "lblPhoneStatus").Text = ""
    End Sub

    Private Shared Sub Dial(form As Form1, number As String)
        Reset(form)
        Field(Of TextBox)(form, "txtDialNumber").Text = number
        Click(form, "btnCall")
    End Sub

    ''' <summary>Calls a private key handler of the form as the key would.</summary>
    Private Shared Sub Key(form As Form, handler As String, sender As Object, args As EventArgs)
        form.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {sender, args})
    End Sub

    Private Shared Function Ringing(form As Form1) As Boolean
        Return Pump(Function() Calls(form).HasPendingIncomingCall, 8000)
    End Function

    Private Shared Sub Press(form As Form1, keyCode As Keys)
        Reset(form)
        Key(form, "Form1_KeyDown", form, New KeyEventArgs(keyCode))
    End Sub

    Private Shared Function Logged(user As String) As Integer
        Return CInt(Sql($"SELECT COUNT(*) FROM dbo.CallLogs WHERE ExtensionNumber = '{user}'").Rows(0)(0))
    End Function

    Private Shared Function History(form As Form1) As List(Of CallRecord)
        Return Field(Of DataGridView)(form, "dgvCallLog").Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, CallRecord)).ToList()
    End Function

    ''' <summary>The amplitude of one frequency in 8 kHz samples (Goertzel's algorithm).</summary>
    Private Shared Function Amplitude(samples As Single(), frequency As Double) As Double
        Dim coefficient = 2 * Math.Cos(2 * Math.PI * frequency / 8000)
        Dim previous = 0.0
        Dim beforePrevious = 0.0
        For Each sample In samples
            Dim current = sample + coefficient * previous - beforePrevious
            beforePrevious = previous
            previous = current
        Next
        Return 2 * Math.Sqrt(previous * previous + beforePrevious * beforePrevious - coefficient * previous * beforePrevious) / samples.Length
    End Function

    ''' <summary>Sends the phone on port a NOTIFY of another dialog (a subscription ending) and waits for its 200.</summary>
    Private Shared Sub NotifyUnrelated(user As String, port As Integer)
        Using udp As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
            Dim notify = $"NOTIFY sip:{user}@127.0.0.1:{port} SIP/2.0{vbCrLf}Via: SIP/2.0/UDP {udp.Client.LocalEndPoint};branch=z9hG4bK{Guid.NewGuid():N}{vbCrLf}" &
                         $"From: <sip:{user}@127.0.0.1>;tag=mwi{vbCrLf}To: <sip:{user}@127.0.0.1>{vbCrLf}Call-ID: {Guid.NewGuid():N}{vbCrLf}CSeq: 1 NOTIFY{vbCrLf}" &
                         $"Event: message-summary{vbCrLf}Subscription-State: terminated;reason=timeout{vbCrLf}Content-Length: 0{vbCrLf}{vbCrLf}"
            Dim data = Text.Encoding.ASCII.GetBytes(notify)
            udp.Send(data, data.Length, "127.0.0.1", port)
            udp.Client.ReceiveTimeout = 3000
            Assert.StartsWith("SIP/2.0 200", Text.Encoding.ASCII.GetString(udp.Receive(Nothing)))
        End Using
    End Sub

    ''' <summary>Opens the window as extension user (its calls only in the history grid) and waits for the registration.</summary>
    Private Shared Function Phone(user As String, port As Integer, Optional transport As String = "UDP") As Form1
        Sql($"DELETE FROM dbo.CallLogs WHERE ExtensionNumber = '{user}'")
        Dim settings = NewSettings(user, port)
        settings.SipTransportProtocol = transport
        Dim form = OpenMainWindow(settings)
        Field(Of TextBox)(form, "txtFilterExtension").Text = user
        Assert.True(Registered(form), Field(Of Label)(form, "lblConnectionStatus").Text)
        Return form
    End Function

    ''' <summary>Job 4 over TCP: the TCP profile registers and its calls go over TCP (the far end sees our TCP Via).</summary>
    <Fact>
    Public Sub RegistersAndCallsOverTcp()
        SippPeer.Register("8002", 5302)
        Dim form = Phone("8001", 5301, "TCP")
        Using peer As New SippPeer("uas_bye", "8002", 5302, pauseMs:=200)
            Try
                Assert.True(Field(Of RadioButton)(form, "rdTCP").Checked)
                Dial(form, "8002")
                Assert.True(peer.Succeeded(10000), peer.Errors)
                Assert.Matches("Via: SIP/2.0/TCP [^\r\n]*:5301", peer.Received("INVITE").Single())
                Assert.True(Idle(form))
            Finally
                form.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Jobs 5 and 25: the Call button dials, Hang up ends the call with BYE, and the call is logged
    ''' (Outgoing, its duration, its recording under \\network\recordCall\UTC date\), and another
    ''' dialog's NOTIFY during it changes nothing; Enter in the dial box dials too, and the far end's
    ''' BYE ends and logs that call.
    ''' </summary>
    <Fact>
    Public Sub DialsOutHangsUpAndLogsTheRecordedCall()
        SippPeer.Register("8012", 5312)
        Environment.SetEnvironmentVariable("SOFTPHONE_MIC_WAV", Tone(Path.Combine(BaseDir, "mic.wav")))
        Dim form = Phone("8011", 5311)
        Try
            Using peer As New SippPeer("uas", "8012", 5312)
                Dial(form, "8012")
                Assert.True(Connected(form))
                ' Another dialog's subscription ending leaves the call as it is.
                NotifyUnrelated("8011", 5311)
                PumpFor(1100)
                Click(form, "btnHangup")
                Assert.True(peer.Succeeded(5000), peer.Errors)
            End Using
            Assert.True(Pump(Function() History(form).Count = 1, 5000))
            Dim logged = History(form).Single()
            Assert.Equal({"8012", "Outgoing", "8011"}, {logged.PhoneNumber, logged.Direction, logged.ExtensionNumber})
            Assert.InRange(logged.DurationSeconds, 1, 3)
            Dim folder = $"\\tmp\softphone-test-share\recordCall\{DateTime.UtcNow:yyyy-MM-dd}\"
            Assert.StartsWith(folder & "call_8012_", logged.RecordingPath.Replace("/", "\"))
            Dim wav = File.ReadAllBytes($"/tmp/softphone-test-share/recordCall/{DateTime.UtcNow:yyyy-MM-dd}/{logged.RecordingPath.Substring(folder.Length)}")
            ' The recording lasts as long as the call and holds the microphone's 440 Hz tone and the
            ' far end's 1 kHz tone (what the speaker played, through the loopback).
            Using reader As New NAudio.Wave.WaveFileReader(New MemoryStream(wav))
                Assert.InRange(reader.TotalTime.TotalSeconds, logged.DurationSeconds - 1, logged.DurationSeconds + 1.5)
                Dim samples = New Single(reader.SampleCount - 1) {}
                Dim provider = reader.ToSampleProvider()
                provider.Read(samples, 0, samples.Length)
                Dim talk = samples.Skip(2400).ToArray()
                Assert.InRange(Amplitude(talk, 440), 0.2, 0.35)
                Assert.InRange(Amplitude(talk, 1000), 0.1, 0.35)
            End Using

            Using peer As New SippPeer("uas_bye", "8012", 5312, pauseMs:=300)
                Dim box = Field(Of TextBox)(form, "txtDialNumber")
                box.Text = "8012"
                Key(form, "txtDialNumber_KeyDown", box, New KeyEventArgs(Keys.Enter))
                Assert.True(peer.Succeeded(8000), peer.Errors)
            End Using
            Assert.True(Pump(Function() History(form).Count = 2, 5000))
            Assert.True(Idle(form))
        Finally
            Environment.SetEnvironmentVariable("SOFTPHONE_MIC_WAV", Nothing)
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Job 6: an incoming call starts the ring tone once however often its status repeats, shows the
    ''' caller's number, Enter answers it and the caller's BYE ends and logs it; a caller who cancels
    ''' while it rings ends the ringing, and nothing is logged.
    ''' </summary>
    <Fact>
    Public Sub IncomingCallIsAnsweredByEnterAndEndedByTheCaller()
        Dim form = Phone("8021", 5321)
        Field(Of TextBox)(form, "txtIncomingRingTone").Text = Tone(Path.Combine(BaseDir, "ring.wav"))
        Try
            Using caller As New SippPeer("uac_bye", "09128022001", 5322, toUser:="8021", pauseMs:=500)
                Assert.True(Ringing(form))
                Assert.True(Pump(Function() Field(Of Label)(form, "lblIncomingNumber").Text = "09128022001", 2000))
                Press(form, Keys.Enter)
                Assert.True(Connected(form))
                Assert.True(caller.Succeeded(5000), caller.Errors)
            End Using
            Assert.True(Idle(form))
            Assert.True(Pump(Function() History(form).Count = 1, 5000))
            Assert.Equal({"09128022001", "Incoming"}, {History(form)(0).PhoneNumber, History(form)(0).Direction})

            Using caller As New SippPeer("uac_cancel", "09128022001", 5322, toUser:="8021", pauseMs:=300)
                Assert.True(Ringing(form))
                Assert.True(caller.Succeeded(5000), caller.Errors)
                Assert.True(Idle(form))
                Assert.Contains(caller.Received("SIP/2.0"), Function(m) m.StartsWith("SIP/2.0 487"))
            End Using
            PumpFor(300)
            Assert.Equal(1, Logged("8021"))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Job 7: Hang up on a ringing call answers it and transfers the caller to 314; with the survey
    ''' option, Escape on an answered external call transfers it to 999.
    ''' </summary>
    <Fact>
    Public Sub HangUpTransfersRingingCallTo314AndExternalCallToSurvey()
        Dim form = Phone("8031", 5331)
        Try
            Using caller As New SippPeer("uac_refer", "09128032001", 5332, toUser:="8031")
                Assert.True(Ringing(form))
                Click(form, "btnHangup")
                Assert.True(caller.Succeeded(8000), caller.Errors)
                Assert.Contains("Refer-To: <sip:314@127.0.0.1>", caller.Received("REFER").Single())
            End Using
            Field(Of CheckBox)(form, "chNazarsanji").Checked = True
            Using caller As New SippPeer("uac_refer", "09128032001", 5332, toUser:="8031")
                Assert.True(Ringing(form))
                Press(form, Keys.Enter)
                Assert.True(Connected(form))
                Press(form, Keys.Escape)
                Assert.True(caller.Succeeded(8000), caller.Errors)
                Assert.Contains("Refer-To: <sip:999@127.0.0.1>", caller.Received("REFER").Single())
            End Using
            Assert.True(Idle(form))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>Job 10: while paused an incoming call gets 486 and is logged as Missed; after Resume calls ring again.</summary>
    <Fact>
    Public Sub PausedPhoneAnswersBusyAndLogsMissedUntilResumed()
        Dim form = Phone("8041", 5341)
        Try
            Click(form, "btnPause")
            Assert.Equal("Resume", Field(Of Button)(form, "btnPause").Text)
            Using caller As New SippPeer("uac_cancel", "09128042001", 5342, toUser:="8041")
                Assert.True(caller.Succeeded(5000), caller.Errors)
                Assert.Contains(caller.Received("SIP/2.0"), Function(m) m.StartsWith("SIP/2.0 486"))
            End Using
            Assert.True(Pump(Function() History(form).Any(Function(r) r.Direction = "Missed" AndAlso r.PhoneNumber = "09128042001"), 5000))

            Click(form, "btnPause")
            Assert.Equal("Pause", Field(Of Button)(form, "btnPause").Text)
            Using caller As New SippPeer("uac_cancel", "09128042001", 5342, toUser:="8041", pauseMs:=200)
                Assert.True(Ringing(form))
                Assert.True(caller.Succeeded(5000), caller.Errors)
            End Using
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Jobs 9, 16 and 8: Survey on a 4-character number hangs up; on an answered external call Survey
    ''' (999), an extension button and Transfer (the typed extension) each send a REFER to their target,
    ''' after which the phone is ready and dials none of them itself; a transfer that fails is reported.
    ''' </summary>
    <Fact>
    Public Sub TransferSurveyAndExtensionButtonsReferTheCall()
        SippPeer.Register("09128052001", 5352)
        SippPeer.Register("8053", 5353)
        Dim savedExtensions = LocalExtensionStore.Load()
        LocalExtensionStore.Save(New List(Of ExtensionEntry) From {New ExtensionEntry With {.Title = "Sales", .Extension = "8054"}})
        Dim form = Phone("8051", 5351)
        Try
            Using peer As New SippPeer("uas", "8053", 5353)
                Dial(form, "8053")
                Assert.True(Connected(form))
                Click(form, "btnSurvey")
                Assert.True(peer.Succeeded(5000), peer.Errors)
                Assert.Empty(peer.Received("REFER"))
            End Using
            Dim statuses As New Collections.Concurrent.ConcurrentQueue(Of String)
            AddHandler Calls(form).PhoneStatusChanged, Sub(s, status) statuses.Enqueue(status)
            AddHandler Calls(form).CallStatusChanged, Sub(s, status) statuses.Enqueue(status)
            Dim transfers As New Dictionary(Of String, Action) From {
                {"999", Sub() Click(form, "btnSurvey")},
                {"8054", Sub() Field(Of FlowLayoutPanel)(form, "_extensionsFlow").Controls.OfType(Of Button)().Single(Function(b) CStr(b.Tag) = "8054").PerformClick()},
                {"8055", Sub()
                             InputBoxAnswer = "8055"
                             Click(form, "btnTransfer")
                         End Sub}}
            For Each transfer In transfers
                Using peer As New SippPeer("uas", "09128052001", 5352)
                    Dial(form, "09128052001")
                    Assert.True(Connected(form))
                    transfer.Value.Invoke()
                    Assert.True(peer.Succeeded(8000), peer.Errors)
                    Assert.Contains($"Refer-To: <sip:{transfer.Key}@127.0.0.1>", peer.Received("REFER").Single())
                    Assert.True(Pump(Function() Field(Of Label)(form, "lblPhoneStatus").Text = "Phone ready", 3000), transfer.Key)
                End Using
            Next
            ' The transfer alone brings the caller to the extension: the phone dials none itself.
            Assert.DoesNotContain(statuses, Function(status) status.Contains("تماس با 8055"))
            ' A transfer the far end reports as failed is shown as failed.
            Using peer As New SippPeer("uas", "09128052001", 5352, transfer:="603 Declined")
                Dial(form, "09128052001")
                Assert.True(Connected(form))
                Click(form, "btnSurvey")
                Assert.True(peer.Succeeded(8000), peer.Errors)
                Assert.True(Pump(Function() statuses.Contains("Transfer failed: 999"), 5000))
            End Using
        Finally
            form.Close()
            LocalExtensionStore.Save(savedExtensions)
        End Try
    End Sub

    ''' <summary>
    ''' Job 12: Hold sends a re-INVITE with a=sendonly and Resume one with a=sendrecv; a second call
    ''' made while one is held, then Hold again, swaps them (the second held, the first resumed); a
    ''' caller then finds the line busy (486). Hang up ends the current call; a third call then goes
    ''' out beside the held one, and Hang up ends it, then the held one. After another swap, the held
    ''' call's own hang-up ends the held call, and the current one goes on.
    ''' </summary>
    <Fact>
    Public Sub HoldResumeAndSwapWithASecondCall()
        SippPeer.Register("8062", 5362)
        SippPeer.Register("8063", 5363)
        SippPeer.Register("8064", 5368)
        Dim form = Phone("8061", 5361)
        Dim hold = Field(Of Button)(form, "btnHold")
        Dim swapped = False
        AddHandler Calls(form).CallStatusChanged, Sub(s, status) swapped = swapped OrElse status = "Call swapped"
        Try
            Using first As New SippPeer("uas", "8062", 5362), second As New SippPeer("uas", "8063", 5363)
                Dial(form, "8062")
                Assert.True(Connected(form))
                Click(form, "btnHold")
                Assert.True(Pump(Function() hold.Text = "Resume", 5000))
                Click(form, "btnHold")
                Assert.True(Pump(Function() hold.Text = "Hold", 5000))
                Click(form, "btnHold")
                Assert.True(Pump(Function() hold.Text = "Resume", 5000))
                Dial(form, "8063")
                Assert.True(Connected(form))
                Click(form, "btnHold")
                Assert.True(Pump(Function() swapped, 5000))
                Assert.Equal("8062", Calls(form).ActiveCallNumber)
                Using caller As New SippPeer("uac_cancel", "09128064001", 5366, toUser:="8061")
                    Assert.True(caller.Succeeded(5000), caller.Errors)
                    Assert.Contains(caller.Received("SIP/2.0"), Function(m) m.StartsWith("SIP/2.0 486"))
                End Using
                Click(form, "btnHangup")
                Assert.True(first.Succeeded(5000), first.Errors)
                Using third As New SippPeer("uas", "8064", 5368)
                    Dial(form, "8064")
                    Assert.True(Connected(form))
                    Click(form, "btnHangup")
                    Assert.True(third.Succeeded(5000), third.Errors)
                End Using
                Click(form, "btnHangup")
                Assert.True(second.Succeeded(5000), second.Errors)
                Dim directions = Function(peer As SippPeer) peer.Received("INVITE").Select(Function(m) Text.RegularExpressions.Regex.Match(m, "a=(sendrecv|sendonly|recvonly|inactive)").Value)
                Assert.Equal({"a=sendrecv", "a=sendonly", "a=sendrecv", "a=sendonly", "a=sendrecv"}, directions(first))
                Assert.Equal({"a=sendrecv", "a=sendonly"}, directions(second))
            End Using
            Assert.True(Pump(Function() History(form).Count = 3, 5000))
            Assert.True(Idle(form) AndAlso Not Calls(form).IsOnHold)

            Using first As New SippPeer("uas", "8062", 5362), second As New SippPeer("uas_hold_bye", "8063", 5363, pauseMs:=1000)
                Dial(form, "8062")
                Assert.True(Connected(form))
                Click(form, "btnHold")
                Assert.True(Pump(Function() Calls(form).IsOnHold, 5000))
                Dial(form, "8063")
                Assert.True(Connected(form))
                swapped = False
                Click(form, "btnHold")
                Assert.True(Pump(Function() swapped, 5000))
                Assert.True(second.Succeeded(5000), second.Errors)
                Assert.True(Pump(Function() Not Calls(form).IsOnHold, 3000))
                Assert.Equal("8062", Calls(form).ActiveCallNumber)
                Click(form, "btnHangup")
                Assert.True(first.Succeeded(5000), first.Errors)
            End Using
            Assert.True(Pump(Function() History(form).Count = 5, 5000))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Job 13 and playback: the far end's RFC 2833 "#" arrives as DtmfReceived; digits, * and # typed
    ''' during the call reach the far end as RFC 2833 events; a WAV played into the call reaches it as
    ''' PCMU that decodes to the file's samples, also when it replaces a file still playing. The far
    ''' end's SDP names a port this test listens on.
    ''' </summary>
    <Fact>
    Public Sub DtmfBothWaysAndPlayedAudioReachTheFarEnd()
        SippPeer.Register("8072", 5372)
        Dim form = Phone("8071", 5371)
        Dim tones As New Collections.Concurrent.ConcurrentQueue(Of String)
        AddHandler Calls(form).DtmfReceived, Sub(s, tone) tones.Enqueue(tone)
        Dim packets As New Collections.Concurrent.ConcurrentQueue(Of Byte())
        Dim samples = Enumerable.Range(0, 4000).Select(Function(n) CShort(12000 * Math.Cos(2 * Math.PI * n * (200 + n \ 8) / 8000))).ToArray()
        Using rtp As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0)),
              peer As New SippPeer("uas", "8072", 5372, rtpPort:=CType(rtp.Client.LocalEndPoint, Net.IPEndPoint).Port)
            Dim listener As New Threading.Thread(Sub()
                                                    Try
                                                        Do
                                                            packets.Enqueue(rtp.Receive(Nothing))
                                                        Loop
                                                    Catch
                                                    End Try
                                                End Sub) With {.IsBackground = True}
            listener.Start()
            Try
                Dial(form, "8072")
                Assert.True(Connected(form))
                Assert.True(Pump(Function() tones.Contains("#"), 5000), String.Join(",", tones))

                form.ActiveControl = Field(Of DataGridView)(form, "dgvCallLog")
                For Each digit In "19*#"
                    Key(form, "Form1_KeyPress", form, New KeyPressEventArgs(digit))
                    PumpFor(300)
                Next

                Dim wav = Path.Combine(Path.GetTempPath(), "softphone-tone.wav")
                Using writer As New NAudio.Wave.WaveFileWriter(wav, New NAudio.Wave.WaveFormat(8000, 16, 1))
                    writer.WriteSamples(samples, 0, samples.Length)
                End Using
                ' A file started while a silent one still plays replaces it: the microphone stays
                ' off during the file and comes back after it.
                Dim silence = Path.Combine(Path.GetTempPath(), "softphone-silence.wav")
                Using writer As New NAudio.Wave.WaveFileWriter(silence, New NAudio.Wave.WaveFormat(8000, 16, 1))
                    writer.WriteSamples(New Short(7999) {}, 0, 8000)
                End Using
                Dim replaced = Calls(form).PlayAudioFileAsync(silence)
                PumpFor(200)
                Dim play = Calls(form).PlayAudioFileAsync(wav)
                Assert.True(Pump(Function() play.IsCompleted, 5000))
                PumpFor(200)
                Dim afterPlayback = packets.Count
                PumpFor(300)
                Assert.True(packets.Count > afterPlayback, "the microphone did not come back after the file")
                Click(form, "btnHangup")
                Assert.True(peer.Succeeded(5000), peer.Errors)
            Finally
                rtp.Close()
            End Try
            Dim received = packets.ToArray()
            Dim events = received.Where(Function(p) (p(1) And &H7F) = 101).GroupBy(Function(p) BitConverter.ToUInt32(p, 4)).Select(Function(g) g.First()(12))
            Assert.Equal(New Byte() {1, 9, 10, 11}, events)
            Dim audio = received.Where(Function(p) (p(1) And &H7F) = 0).SelectMany(Function(p) p.Skip(12)).Select(Function(b) NAudio.Codecs.MuLawDecoder.MuLawToLinearSample(b)).ToArray()
            Dim start = Array.FindIndex(audio, Function(x) Math.Abs(x) > 1000)
            Assert.True(start >= 0 AndAlso audio.Length >= start + samples.Length, $"{audio.Length} samples, the file's from {start}")
            Assert.InRange(Enumerable.Range(0, samples.Length).Max(Function(i) Math.Abs(audio(start + i) - samples(i))), 0, 400)
        End Using
    End Sub
End Class
