' Stand-in for NAudio's WaveInEvent (NAudio.WinMM; the winmm.dll microphone needs Windows). The
' microphone gives the samples of the WAV file named by the environment variable SOFTPHONE_MIC_WAV,
' as 16-bit PCM mono at the rate of the WaveFormat asked for (the callers ask for 8 kHz 16-bit mono),
' or silence when the variable is unset or empty. The file loops: after its end it starts again, like
' a person who keeps talking, and every StartRecording starts at its beginning. A named file that
' cannot be read makes StartRecording throw, as a missing device would. DataAvailable comes every
' BufferMilliseconds at real-time pace (see PacedCaptureDevice). DeviceNumber is kept but there is
' only the one microphone.
Imports NAudio.Wave.SampleProviders

Namespace NAudio.Wave

    Public Class WaveInEvent
        Inherits PacedCaptureDevice

        Private Const MicrophoneFileVariable As String = "SOFTPHONE_MIC_WAV"

        Public Property DeviceNumber As Integer
        Public Property WaveFormat As WaveFormat = New WaveFormat(8000, 16, 1)
        Public Property BufferMilliseconds As Integer = 100

        Protected Overrides ReadOnly Property BufferSpanMilliseconds As Integer
            Get
                Return BufferMilliseconds
            End Get
        End Property

        Protected Overrides Function OpenSource(ByRef owned As IDisposable) As IWaveProvider
            Dim file As AudioFileReader = Nothing
            Dim source = OpenMicrophone(WaveFormat, file)
            owned = file
            Return source
        End Function

        ''' <summary>The microphone's audio in the format asked for; file is the opened WAV, if any.</summary>
        Private Shared Function OpenMicrophone(format As WaveFormat, ByRef file As AudioFileReader) As IWaveProvider
            Dim path = Environment.GetEnvironmentVariable(MicrophoneFileVariable)
            If String.IsNullOrEmpty(path) Then Return New SilenceProvider(format)

            file = New AudioFileReader(path)
            Try
                Dim samples As ISampleProvider = New LoopingSamples(file)
                If samples.WaveFormat.Channels = 2 Then
                    samples = New StereoToMonoSampleProvider(samples)
                ElseIf samples.WaveFormat.Channels <> 1 Then
                    Throw New NotSupportedException($"{path}: {samples.WaveFormat.Channels} channels cannot be captured as mono.")
                End If
                If samples.WaveFormat.SampleRate <> format.SampleRate Then
                    samples = New WdlResamplingSampleProvider(samples, format.SampleRate)
                End If
                Return New SampleToWaveProvider16(samples)
            Catch
                file.Dispose()
                file = Nothing
                Throw
            End Try
        End Function

        ''' <summary>The file's samples over and over; a file without samples gives silence.</summary>
        Private NotInheritable Class LoopingSamples
            Implements ISampleProvider

            Private ReadOnly _file As AudioFileReader

            Public Sub New(file As AudioFileReader)
                _file = file
            End Sub

            Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
                Get
                    Return _file.WaveFormat
                End Get
            End Property

            Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
                Dim total = 0
                While total < count
                    Dim got = _file.Read(buffer, offset + total, count - total)
                    If got <= 0 Then
                        _file.Rewind()
                        got = _file.Read(buffer, offset + total, count - total)
                        If got <= 0 Then
                            Array.Clear(buffer, offset + total, count - total)
                            Return count
                        End If
                    End If
                    total += got
                End While
                Return total
            End Function
        End Class
    End Class

End Namespace
