' Stand-in for NAudio's WaveOutEvent (NAudio.WinMM; the winmm.dll speaker needs Windows). Play reads
' the provider given to Init on a background thread at real-time pace, 20 ms at a time, until Stop or
' until the provider ends (Read returns 0). What it plays is written to the WAV file named by the
' environment variable SOFTPHONE_SPEAKER_WAV, in the provider's format, or discarded when the variable
' is unset or empty. The file is created at the first Play (replacing an older one), kept across
' Stop/Play, and closed by Dispose; when another speaker in this process has the same file open, this
' one writes <name>-2.wav (then -3, ...) beside it. The loopback stand-in (WasapiLoopbackCapture) hears
' each chunk as it starts playing.
Imports System.Diagnostics
Imports System.IO
Imports System.Threading

Namespace NAudio.Wave

    Public Class WaveOutEvent
        Implements IDisposable

        Private Const SpeakerFileVariable As String = "SOFTPHONE_SPEAKER_WAV"
        Private Const ChunkMilliseconds As Integer = 20
        Private Shared ReadOnly OpenFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly _lock As New Object()
        Private _provider As IWaveProvider
        Private _writer As WaveFileWriter
        Private _writerPath As String
        Private _stopSignal As ManualResetEvent
        Private _thread As Thread
        Private _disposed As Boolean

        Public Sub Init(waveProvider As IWaveProvider)
            SyncLock _lock
                If _thread IsNot Nothing AndAlso _thread.IsAlive Then Throw New InvalidOperationException("Can't re-initialize during playback")
                _provider = waveProvider
            End SyncLock
        End Sub

        ''' <summary>Starts playing; while already playing it does nothing.</summary>
        Public Sub Play()
            SyncLock _lock
                If _disposed Then Throw New ObjectDisposedException(NameOf(WaveOutEvent))
                If _provider Is Nothing Then Throw New InvalidOperationException("Must call Init first")
                If _thread IsNot Nothing AndAlso _thread.IsAlive Then Return
                If _writer Is Nothing Then OpenSpeakerFile(_provider.WaveFormat)
                Dim signal As New ManualResetEvent(False)
                Dim provider = _provider
                Dim writer = _writer
                _stopSignal = signal
                _thread = New Thread(Sub() PlayLoop(provider, writer, signal)) With {.IsBackground = True, .Name = "WaveOutEvent"}
                _thread.Start()
            End SyncLock
        End Sub

        ''' <summary>Stops playing and waits for the playing thread to finish its chunk.</summary>
        Public Sub [Stop]()
            Dim thread As Thread
            SyncLock _lock
                thread = _thread
                _thread = Nothing
                _stopSignal?.Set()
                _stopSignal = Nothing
            End SyncLock
            If thread IsNot Nothing AndAlso thread IsNot Threading.Thread.CurrentThread Then thread.Join(1000)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
            SyncLock _lock
                _disposed = True
                If _writer IsNot Nothing Then
                    _writer.Dispose()
                    _writer = Nothing
                    SyncLock OpenFiles
                        OpenFiles.Remove(_writerPath)
                    End SyncLock
                End If
            End SyncLock
        End Sub

        Private Sub OpenSpeakerFile(format As WaveFormat)
            Dim named = Environment.GetEnvironmentVariable(SpeakerFileVariable)
            If String.IsNullOrEmpty(named) Then Return
            named = Path.GetFullPath(named)
            SyncLock OpenFiles
                Dim candidate = named
                Dim number = 2
                While OpenFiles.Contains(candidate)
                    candidate = Path.Combine(Path.GetDirectoryName(named),
                                             $"{Path.GetFileNameWithoutExtension(named)}-{number}{Path.GetExtension(named)}")
                    number += 1
                End While
                _writer = New WaveFileWriter(candidate, format)
                _writerPath = candidate
                OpenFiles.Add(candidate)
            End SyncLock
        End Sub

        Private Shared Sub PlayLoop(provider As IWaveProvider, writer As WaveFileWriter, stopSignal As ManualResetEvent)
            Dim format = provider.WaveFormat
            Dim blocks = Math.Max(1, format.AverageBytesPerSecond * ChunkMilliseconds \ 1000 \ format.BlockAlign)
            Dim buffer(blocks * format.BlockAlign - 1) As Byte
            Dim clock = Stopwatch.StartNew()
            Dim playedBytes As Long = 0
            Do
                Dim read = provider.Read(buffer, 0, buffer.Length)
                If read <= 0 Then Exit Do
                If writer IsNot Nothing Then
                    writer.Write(buffer, 0, read)
                    writer.Flush()
                End If
                WasapiLoopbackCapture.Played(provider, format, buffer, read)
                playedBytes += read
                ' The next chunk is read once this one has played.
                Dim waitMs = playedBytes * 1000 \ format.AverageBytesPerSecond - clock.ElapsedMilliseconds
                If stopSignal.WaitOne(CInt(Math.Max(0, waitMs))) Then Exit Do
            Loop
        End Sub
    End Class

End Namespace
