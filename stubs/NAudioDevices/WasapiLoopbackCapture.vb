' Stand-in for NAudio's WasapiLoopbackCapture (NAudio.Wasapi; WASAPI through COM needs Windows): the
' loopback of the speaker stand-ins (WaveOutEvent). It captures in its own format, 48 kHz IEEE float
' stereo like a typical playback device: what the speakers play at that moment, mixed when several
' play, and silence while none plays, 10 ms buffers at real-time pace (see PacedCaptureDevice).
Imports NAudio.Wave.SampleProviders

Namespace NAudio.Wave

    Public Class WasapiLoopbackCapture
        Inherits PacedCaptureDevice

        ''' <summary>The running captures: each mix has a buffer for every speaker heard during its run.</summary>
        Private Shared ReadOnly Running As New Dictionary(Of MixingSampleProvider, Dictionary(Of Object, BufferedWaveProvider))

        Public ReadOnly Property WaveFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)

        Protected Overrides ReadOnly Property BufferSpanMilliseconds As Integer = 10

        Protected Overrides Function OpenSource(ByRef owned As IDisposable) As IWaveProvider
            Dim mix As New MixingSampleProvider(WaveFormat) With {.ReadFully = True}
            SyncLock Running
                Running(mix) = New Dictionary(Of Object, BufferedWaveProvider)()
            End SyncLock
            owned = New RunEnd With {.Mix = mix}
            Return New SampleToWaveProvider(mix)
        End Function

        ''' <summary>
        ''' A speaker hands over each chunk as it starts playing it; every running capture gets it.
        ''' The speaker's wave provider tells the speakers apart.
        ''' </summary>
        Friend Shared Sub Played(speaker As Object, format As WaveFormat, buffer As Byte(), count As Integer)
            SyncLock Running
                For Each run In Running
                    Dim heard As BufferedWaveProvider = Nothing
                    If Not run.Value.TryGetValue(speaker, heard) Then
                        heard = New BufferedWaveProvider(format) With {.DiscardOnBufferOverflow = True}
                        run.Value(speaker) = heard
                        Dim samples = heard.ToSampleProvider()
                        If samples.WaveFormat.Channels = 1 Then
                            samples = New MonoToStereoSampleProvider(samples)
                        End If
                        If samples.WaveFormat.SampleRate <> run.Key.WaveFormat.SampleRate Then
                            samples = New WdlResamplingSampleProvider(samples, run.Key.WaveFormat.SampleRate)
                        End If
                        run.Key.AddMixerInput(samples)
                    End If
                    heard.AddSamples(buffer, 0, count)
                Next
            End SyncLock
        End Sub

        ''' <summary>Ends a run's share of what the speakers play.</summary>
        Private NotInheritable Class RunEnd
            Implements IDisposable

            Public Property Mix As MixingSampleProvider

            Public Sub Dispose() Implements IDisposable.Dispose
                SyncLock Running
                    Running.Remove(Mix)
                End SyncLock
            End Sub
        End Class
    End Class

End Namespace
