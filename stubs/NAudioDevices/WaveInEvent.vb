' Stand-in for NAudio's WaveInEvent (NAudio.WinMM; the winmm.dll microphone needs Windows). The
' microphone gives the samples of the WAV file named by the environment variable SOFTPHONE_MIC_WAV,
' converted to the WaveFormat asked for (channels, rate, 16/24-bit PCM or IEEE float), or silence when
' the variable is unset or empty. The file loops: after its end it starts again, like a person who
' keeps talking, and every StartRecording starts at its beginning. A named file that cannot be read
' makes StartRecording throw, as a missing device would. DataAvailable comes every BufferMilliseconds
' at real-time pace on a capture thread; RecordingStopped is raised on that thread once StopRecording
' has ended the run (it carries the exception when the file or a handler failed). DeviceNumber is kept
' but there is only the one microphone.
Imports NAudio.Wave.SampleProviders

Namespace NAudio.Wave

    Public Class WaveInEvent
        Implements IDisposable

        Private Const MicrophoneFileVariable As String = "SOFTPHONE_MIC_WAV"

        Private ReadOnly _lock As New Object()
        Private _capture As PacedCapture
        Private _disposed As Boolean

        Public Property DeviceNumber As Integer
        Public Property WaveFormat As WaveFormat = New WaveFormat(8000, 16, 1)
        Public Property BufferMilliseconds As Integer = 100

        Public Event DataAvailable As EventHandler(Of WaveInEventArgs)
        Public Event RecordingStopped As EventHandler(Of StoppedEventArgs)

        ''' <summary>Starts a run; a second start while running is ignored.</summary>
        Public Sub StartRecording()
            SyncLock _lock
                If _disposed Then Throw New ObjectDisposedException(NameOf(WaveInEvent))
                If _capture IsNot Nothing AndAlso Not _capture.StopRequested Then Return
                Dim file As AudioFileReader = Nothing
                Dim source = OpenMicrophone(WaveFormat, file)
                _capture = New PacedCapture("WaveInEvent", source, file, BufferMilliseconds,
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

        ''' <summary>The microphone's audio in the format asked for; file is the opened WAV, if any.</summary>
        Private Shared Function OpenMicrophone(format As WaveFormat, ByRef file As AudioFileReader) As IWaveProvider
            Dim path = Environment.GetEnvironmentVariable(MicrophoneFileVariable)
            If String.IsNullOrEmpty(path) Then Return New SilenceProvider(format)

            file = New AudioFileReader(path)
            Try
                Dim samples As ISampleProvider = New LoopingSamples(file)
                If samples.WaveFormat.Channels = 2 AndAlso format.Channels = 1 Then
                    samples = New StereoToMonoSampleProvider(samples)
                ElseIf samples.WaveFormat.Channels = 1 AndAlso format.Channels = 2 Then
                    samples = New MonoToStereoSampleProvider(samples)
                ElseIf samples.WaveFormat.Channels <> format.Channels Then
                    Throw New NotSupportedException($"{path}: {samples.WaveFormat.Channels} channels cannot be captured as {format.Channels}.")
                End If
                If samples.WaveFormat.SampleRate <> format.SampleRate Then
                    samples = New WdlResamplingSampleProvider(samples, format.SampleRate)
                End If

                If format.Encoding = WaveFormatEncoding.Pcm AndAlso format.BitsPerSample = 16 Then Return New SampleToWaveProvider16(samples)
                If format.Encoding = WaveFormatEncoding.Pcm AndAlso format.BitsPerSample = 24 Then Return New SampleToWaveProvider24(samples)
                If format.Encoding = WaveFormatEncoding.IeeeFloat AndAlso format.BitsPerSample = 32 Then Return New SampleToWaveProvider(samples)
                Throw New NotSupportedException($"Capture format {format} is not supported.")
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
