' Stand-in for NAudio's WasapiLoopbackCapture (NAudio.Wasapi; WASAPI through COM needs Windows): the
' speaker's loopback. It captures in its own format, 48 kHz IEEE float stereo like a typical playback
' device, and gives silence, 10 ms buffers at real-time pace (see PacedCaptureDevice).
Namespace NAudio.Wave

    Public Class WasapiLoopbackCapture
        Inherits PacedCaptureDevice

        Public ReadOnly Property WaveFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)

        Protected Overrides ReadOnly Property BufferSpanMilliseconds As Integer = 10

        Protected Overrides Function OpenSource(ByRef owned As IDisposable) As IWaveProvider
            Return New SilenceProvider(WaveFormat)
        End Function
    End Class

End Namespace
