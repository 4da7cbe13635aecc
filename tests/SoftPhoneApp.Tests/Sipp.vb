Imports System.IO

''' <summary>
''' A scripted phone for the tests: one sipp process (Debian's sip-tester) on 127.0.0.1:port that
''' runs a scenario of Scenarios/ for one call through the PBX (kamailio on 127.0.0.1:5060). Its
''' scenario checks the order of what it receives; its exit code says whether the call went as
''' scripted, and its message trace shows what it received.
''' </summary>
Public NotInheritable Class SippPeer
    Implements IDisposable

    Private ReadOnly _process As Process
    Private ReadOnly _trace As String

    ''' <summary>What the uas scenario streams as its voice, from sipp's folder: a 1 kHz tone, one second of raw mu-law.</summary>
    Shared Sub New()
        File.WriteAllBytes(Path.Combine(Path.GetTempPath(), "softphone-far-tone.ul"),
                           Enumerable.Range(0, 8000).Select(Function(n) NAudio.Codecs.MuLawEncoder.LinearToMuLawSample(CShort(9000 * Math.Sin(2 * Math.PI * 1000 * n / 8000)))).ToArray())
    End Sub

    ''' <summary>
    ''' Starts scenario as user (-s, also the digest user) on port. Keys: to (whom a caller calls),
    ''' rtpport (the RTP port its SDP names, default port+1000), transfer (the status a transfer's
    ''' NOTIFY reports); pauseMs is the length of its pauses.
    ''' </summary>
    Public Sub New(scenario As String, user As String, port As Integer, Optional toUser As String = "",
                   Optional rtpPort As Integer = 0, Optional pauseMs As Integer = 0, Optional transfer As String = "200 OK")
        _trace = Path.Combine(Path.GetTempPath(), $"sipp-{user}-{port}.log")
        For Each ext In {"", ".err", ".out"}
            File.Delete(_trace & ext)
        Next
        Dim args = $"127.0.0.1:5060 -sf {Path.Combine(BaseDir, "Scenarios", scenario & ".xml")} -s {user} -au {user} -ap secret " &
                   $"-i 127.0.0.1 -p {port} -mp {port + 2000} -key to '{toUser}' -key rtpport {If(rtpPort = 0, port + 1000, rtpPort)} -key transfer '{transfer}' " &
                   $"-d {pauseMs} -m 1 -nostdin -timeout 30 -timeout_error -trace_msg -message_file {_trace} -trace_err -error_file {_trace}.err"
        ' Its screen goes to a file: reading it through pipes would hold thread-pool threads the phone needs.
        _process = Process.Start(New ProcessStartInfo("/bin/sh", $"-c ""exec sipp {args} >{_trace}.out 2>&1 </dev/null""") With {
            .UseShellExecute = False, .WorkingDirectory = Path.GetTempPath()})
    End Sub

    ''' <summary>Registers extension user (sipp answers the PBX's 401) so that calls to it reach port.</summary>
    Public Shared Sub Register(user As String, port As Integer)
        Using peer As New SippPeer("register", user, port)
            Assert.True(peer.Succeeded(10000), $"sipp could not register {user}: {peer.Errors}")
        End Using
    End Sub

    ''' <summary>True when the scenario ran to its end within the time (the UI keeps pumping meanwhile).</summary>
    Public Function Succeeded(timeoutMs As Integer) As Boolean
        Return Pump(Function() _process.HasExited, timeoutMs) AndAlso _process.ExitCode = 0
    End Function

    ''' <summary>What sipp printed (its last screen and errors), for failure messages.</summary>
    Public ReadOnly Property Errors As String
        Get
            Return String.Concat({".err", ".out"}.Where(Function(ext) File.Exists(_trace & ext)).Select(Function(ext) File.ReadAllText(_trace & ext)))
        End Get
    End Property

    ''' <summary>The messages it received that start with this text (a method, or SIP/2.0 for responses), in order.</summary>
    Public Function Received(start As String) As List(Of String)
        _process.WaitForExit(5000)
        If Not File.Exists(_trace) Then Return New List(Of String)
        Return File.ReadAllText(_trace).Split({"-----------------------------------------------"}, StringSplitOptions.None).
            Where(Function(part) part.Contains(" bytes :")).
            Select(Function(part) part.Substring(part.IndexOf(" bytes :") + 8).Trim()).
            Where(Function(msg) msg.StartsWith(start & " ")).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not _process.HasExited Then _process.Kill()
            _process.WaitForExit(5000)
        Catch
        End Try
        _process.Dispose()
    End Sub
End Class
