' Part of the stand-ins for NAudio's capture devices (WaveInEvent, WasapiLoopbackCapture), which need
' Windows: what the two share. A run reads buffers on its own thread from a wave provider (a WAV file
' or silence) and hands each out once the time it covers has passed, so DataAvailable comes at
' real-time pace; RecordingStopped is raised on that thread once StopRecording has ended the run (it
' carries the exception when the source or a handler failed).
Imports System.Diagnostics
Imports System.Threading

Namespace NAudio.Wave

    Public MustInherit Class PacedCaptureDevice
        Implements IDisposable

        Private ReadOnly _lock As New Object()
        Private _stopSignal As ManualResetEvent
        Private _disposed As Boolean

        Public Event DataAvailable As EventHandler(Of WaveInEventArgs)
        Public Event RecordingStopped As EventHandler(Of StoppedEventArgs)

        ''' <summary>The audio of a new run, and what to dispose when the run ends (or Nothing).</summary>
        Protected MustOverride Function OpenSource(ByRef owned As IDisposable) As IWaveProvider
        Protected MustOverride ReadOnly Property BufferSpanMilliseconds As Integer

        ''' <summary>Starts a run; a second start while running is ignored.</summary>
        Public Sub StartRecording()
            SyncLock _lock
                If _disposed Then Throw New ObjectDisposedException(Me.GetType().Name)
                If _stopSignal IsNot Nothing AndAlso Not _stopSignal.WaitOne(0) Then Return
                Dim owned As IDisposable = Nothing
                Dim source = OpenSource(owned)
                Dim stopSignal As New ManualResetEvent(False)
                _stopSignal = stopSignal
                Dim thread As New Thread(Sub() Run(source, owned, stopSignal)) With {.IsBackground = True, .Name = Me.GetType().Name}
                thread.Start()
            End SyncLock
        End Sub

        ''' <summary>Asks the run to end; RecordingStopped follows from the capture thread.</summary>
        Public Sub StopRecording()
            SyncLock _lock
                _stopSignal?.Set()
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _lock
                _stopSignal?.Set()
                _disposed = True
            End SyncLock
        End Sub

        Private Sub Run(source As IWaveProvider, owned As IDisposable, stopSignal As ManualResetEvent)
            Dim failure As Exception = Nothing
            Try
                Dim format = source.WaveFormat
                Dim blocks = CLng(format.AverageBytesPerSecond) * Math.Max(1, BufferSpanMilliseconds) \ 1000 \ format.BlockAlign
                Dim bufferBytes = CInt(Math.Max(1, blocks)) * format.BlockAlign
                Dim clock = Stopwatch.StartNew()
                Dim deliveredBytes As Long = 0
                Do
                    ' A buffer holds the audio of the time it covers, so it is due once that time has passed.
                    deliveredBytes += bufferBytes
                    Dim waitMs = deliveredBytes * 1000 \ format.AverageBytesPerSecond - clock.ElapsedMilliseconds
                    If stopSignal.WaitOne(CInt(Math.Max(0, waitMs))) Then Exit Do
                    Dim buffer(bufferBytes - 1) As Byte
                    Dim filled = 0
                    While filled < bufferBytes
                        Dim read = source.Read(buffer, filled, bufferBytes - filled)
                        If read <= 0 Then Exit While
                        filled += read
                    End While
                    RaiseEvent DataAvailable(Me, New WaveInEventArgs(buffer, filled))
                Loop
            Catch ex As Exception
                failure = ex
            Finally
                owned?.Dispose()
            End Try
            RaiseEvent RecordingStopped(Me, New StoppedEventArgs(failure))
        End Sub
    End Class

End Namespace
