' Stand-in for NAudio's WasapiLoopbackCapture (NAudio.Wasapi; WASAPI through COM needs Windows): the
' speaker's loopback. It captures in its own format, 48 kHz IEEE float stereo like a typical playback
' device, and gives silence, 10 ms buffers at real-time pace. RecordingStopped is raised on the capture
' thread once StopRecording has ended the run.
Namespace NAudio.Wave

    Public Class WasapiLoopbackCapture
        Implements IDisposable

        Private Const BufferMilliseconds As Integer = 10
        Private ReadOnly _lock As New Object()
        Private _capture As PacedCapture
        Private _disposed As Boolean

        Public ReadOnly Property WaveFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)

        Public Event DataAvailable As EventHandler(Of WaveInEventArgs)
        Public Event RecordingStopped As EventHandler(Of StoppedEventArgs)

        ''' <summary>Starts a run; a second start while running is ignored.</summary>
        Public Sub StartRecording()
            SyncLock _lock
                If _disposed Then Throw New ObjectDisposedException(NameOf(WasapiLoopbackCapture))
                If _capture IsNot Nothing AndAlso Not _capture.StopRequested Then Return
                _capture = New PacedCapture("WasapiLoopbackCapture", New SilenceProvider(WaveFormat), Nothing, BufferMilliseconds,
                                            Sub(e) RaiseEvent DataAvailable(Me, e),
                                            Sub(e) RaiseEvent RecordingStopped(Me, e))
            End SyncLock
        End Sub

        ''' <summary>Asks the run to end; RecordingStopped follows from the capture thread.</summary>
        Public Sub StopRecording()
            SyncLock _lock
                _capture?.RequestStop()
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _lock
                _capture?.RequestStop()
                _disposed = True
            End SyncLock
        End Sub
    End Class

End Namespace
