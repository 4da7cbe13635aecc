' Part of the stand-ins for NAudio's capture devices (WaveInEvent, WasapiLoopbackCapture), which need
' Windows: the capture thread they share. Each buffer is read from a wave provider (a WAV file or
' silence) and handed out once the time it covers has passed, so DataAvailable comes at real-time pace.
Imports System.Diagnostics
Imports System.Threading

Namespace NAudio.Wave

    ''' <summary>One run of a capture, from StartRecording until the stop it is asked for.</summary>
    Friend NotInheritable Class PacedCapture
        Private ReadOnly _source As IWaveProvider
        Private ReadOnly _ownedSource As IDisposable
        Private ReadOnly _bufferBytes As Integer
        Private ReadOnly _dataAvailable As Action(Of WaveInEventArgs)
        Private ReadOnly _stopped As Action(Of StoppedEventArgs)
        Private ReadOnly _stopSignal As New ManualResetEvent(False)

        ''' <param name="ownedSource">Disposed when the run ends (the file behind the source), or Nothing.</param>
        Public Sub New(threadName As String, source As IWaveProvider, ownedSource As IDisposable, bufferMilliseconds As Integer,
                       dataAvailable As Action(Of WaveInEventArgs), stopped As Action(Of StoppedEventArgs))
            _source = source
            _ownedSource = ownedSource
            Dim format = source.WaveFormat
            Dim blocks = CLng(format.AverageBytesPerSecond) * Math.Max(1, bufferMilliseconds) \ 1000 \ format.BlockAlign
            _bufferBytes = CInt(Math.Max(1, blocks)) * format.BlockAlign
            _dataAvailable = dataAvailable
            _stopped = stopped
            Dim thread As New Thread(AddressOf Run) With {.IsBackground = True, .Name = threadName}
            thread.Start()
        End Sub

        Public ReadOnly Property StopRequested As Boolean
            Get
                Return _stopSignal.WaitOne(0)
            End Get
        End Property

        ''' <summary>The thread delivers no more buffers and raises the stop event as it ends.</summary>
        Public Sub RequestStop()
            _stopSignal.Set()
        End Sub

        Private Sub Run()
            Dim failure As Exception = Nothing
            Try
                Dim bytesPerSecond = _source.WaveFormat.AverageBytesPerSecond
                Dim clock = Stopwatch.StartNew()
                Dim deliveredBytes As Long = 0
                Do
                    ' A buffer holds the audio of the time it covers, so it is due once that time has passed.
                    deliveredBytes += _bufferBytes
                    Dim waitMs = deliveredBytes * 1000 \ bytesPerSecond - clock.ElapsedMilliseconds
                    If _stopSignal.WaitOne(CInt(Math.Max(0, waitMs))) Then Exit Do
                    Dim buffer(_bufferBytes - 1) As Byte
                    Dim filled = 0
                    While filled < _bufferBytes
                        Dim read = _source.Read(buffer, filled, _bufferBytes - filled)
                        If read <= 0 Then Exit While
                        filled += read
                    End While
                    _dataAvailable(New WaveInEventArgs(buffer, filled))
                Loop
            Catch ex As Exception
                ' A failing source or handler ends the capture, reported through the stop event.
                failure = ex
            Finally
                _ownedSource?.Dispose()
            End Try
            _stopped(New StoppedEventArgs(failure))
        End Sub
    End Class

End Namespace
