' Captures microphone audio through an NAudio WaveInEvent as 8 kHz 16-bit mono PCM and raises each
' buffer twice: once as raw samples and once encoded to G.711 mu-law or A-law, as chosen by
' _selectedFormat. An audio file can be played in place of the microphone. It is resampled to 8
' kHz, mixed to mono and cut into 20 ms frames, which go out through the same two events at
' real-time pace. The microphone is paused for the length of the file and resumed afterwards. The
' capture device in _waveIn is created, started, stopped and disposed under _waveInLock, because
' the caller's threads and the background playback thread all reach it. StartAudio or ResumeAudio
' builds the device when there is none, PauseAudio stops it but keeps it, and CloseAudio disposes
' it.
Imports System.IO
Imports System.Threading
Imports NAudio.Codecs
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports SIPSorceryMedia.Abstractions

Friend Class NAudioAudioSource
    Implements IAudioSource

    ''' <summary>
    ''' Guards every creation, start, stop and disposal of _waveIn. Monitor locks are re-entrant, so
    ''' ResumeAudio can call EnsureWaveIn while already holding this lock.
    ''' </summary>
    Private ReadOnly _waveInLock As New Object
    ''' <summary>
    ''' Both entries are 8000 Hz mono, which matches the capture format and the resampling target
    ''' used below.
    ''' </summary>
    Private ReadOnly _supportedFormats As List(Of AudioFormat) = New List(Of AudioFormat) From {
    New AudioFormat(AudioCodecsEnum.PCMU, 0, 8000, 1, String.Empty),
    New AudioFormat(AudioCodecsEnum.PCMA, 0, 8000, 1, String.Empty)
}
    Private _waveIn As WaveInEvent
    Private _isPaused As Boolean
    ''' <summary>
    ''' Nothing means every supported format is offered.
    ''' </summary>
    Private _formatFilter As Func(Of AudioFormat, Boolean)
    ''' <summary>
    ''' Field initializers run in declaration order, so _supportedFormats already exists here and
    ''' the default selection is PCMU.
    ''' </summary>
    Private _selectedFormat As AudioFormat = _supportedFormats.First()
    Private _playbackCts As CancellationTokenSource

    ''' <summary>
    ''' Kept so that the next PlayAudioFileAsync can wait for this playback to finish before it
    ''' starts its own.
    ''' </summary>
    Private _playbackTask As Task
    Public Event OnAudioSourceEncodedSample As EncodedSampleDelegate Implements IAudioSource.OnAudioSourceEncodedSample
    Public Event OnAudioSourceEncodedFrameReady As Action(Of EncodedAudioFrame) Implements IAudioSource.OnAudioSourceEncodedFrameReady
    Public Event OnAudioSourceRawSample As RawAudioSampleDelegate Implements IAudioSource.OnAudioSourceRawSample
    Public Event OnAudioSourceError As SourceErrorDelegate Implements IAudioSource.OnAudioSourceError

    ''' <summary>
    ''' Does nothing once a device exists. The format is 8 kHz 16-bit mono, and 20 ms buffers hold
    ''' 160 samples (320 bytes). Handlers are attached only when the device is created, and
    ''' CloseAudio detaches them.
    ''' </summary>
    Private Sub EnsureWaveIn()
        SyncLock _waveInLock
            If _waveIn IsNot Nothing Then Return
            _waveIn = New WaveInEvent With {
                .DeviceNumber = 0,
                .WaveFormat = New WaveFormat(8000, 16, 1),
                .BufferMilliseconds = 20
            }
            AddHandler _waveIn.DataAvailable, AddressOf OnWaveInDataAvailable
            AddHandler _waveIn.RecordingStopped, AddressOf OnWaveInStopped
        End SyncLock
    End Sub

    ''' <summary>
    ''' A normal stop from PauseAudio or CloseAudio has no exception and raises nothing.
    ''' </summary>
    Private Sub OnWaveInStopped(sender As Object, e As StoppedEventArgs)
        If e.Exception IsNot Nothing Then
            RaiseEvent OnAudioSourceError(e.Exception.Message)
        End If
    End Sub

    Private Sub OnWaveInDataAvailable(sender As Object, e As WaveInEventArgs)
        Dim bytesPerSample As Integer = 2
        ' Two bytes per sample matches the 16-bit capture format, so 320 recorded bytes give 160
        ' samples.
        Dim samplesRecorded As Integer = e.BytesRecorded \ bytesPerSample
        If samplesRecorded = 0 Then Return

        ' convert to 16-bit PCM samples
        Dim pcmSamples(0 To samplesRecorded - 1) As Short
        ' Copies the bytes as they are, so each consecutive byte pair becomes one Short sample.
        System.Buffer.BlockCopy(e.Buffer, 0, pcmSamples, 0, e.BytesRecorded)

        ' raise raw sample event
        Dim samplesPerSecond As UInteger = 8000
        ' For example, 160 samples * 1000 \ 8000 = 20 ms. Integer division truncates, so 100
        ' samples gives 12 ms.
        Dim durationMilliseconds As UInteger = CUInt((samplesRecorded * 1000L) \ samplesPerSecond)
        ' Subscribers get the unencoded PCM before any G.711 conversion.
        RaiseEvent OnAudioSourceRawSample(CType(samplesPerSecond, AudioSamplingRatesEnum), durationMilliseconds, pcmSamples)

        ' encode to target audio format (PCMU or PCMA)
        Dim encodedSample(0 To samplesRecorded - 1) As Byte
        ' The codec is read again for every buffer, so a format change takes effect at the next
        ' buffer. Any codec other than PCMA is encoded as mu-law.
        If _selectedFormat.Codec = AudioCodecsEnum.PCMA Then
            For index As Integer = 0 To samplesRecorded - 1
                encodedSample(index) = ALawEncoder.LinearToALawSample(pcmSamples(index))
            Next
        Else
            For index As Integer = 0 To samplesRecorded - 1
                encodedSample(index) = MuLawEncoder.LinearToMuLawSample(pcmSamples(index))
            Next
        End If
        ' G.711 gives one byte per sample, so 160 samples give 160 bytes. The sample count is
        ' passed as the duration, one unit per sample at 8 kHz.
        RaiseEvent OnAudioSourceEncodedSample(CType(samplesRecorded, UInteger), encodedSample)
    End Sub

    ''' <summary>
    ''' Returns a new list on each call, so callers cannot change _supportedFormats. The filter is
    ''' applied afresh every time.
    ''' </summary>
    Public Function GetAudioSourceFormats() As List(Of AudioFormat) Implements IAudioSource.GetAudioSourceFormats
        Return If(_formatFilter IsNot Nothing,
            _supportedFormats.Where(Function(f) _formatFilter(f)).ToList(),
            _supportedFormats.ToList())
    End Function

    ''' <summary>
    ''' The format is stored without any check against the supported list. Recording is restarted
    ''' only when a device exists and the source is not paused.
    ''' </summary>
    Public Sub SetAudioSourceFormat(audioFormat As AudioFormat) Implements IAudioSource.SetAudioSourceFormat
        If audioFormat.Equals(AudioFormat.Empty) Then Return
        _selectedFormat = audioFormat
        SyncLock _waveInLock
            If _waveIn IsNot Nothing AndAlso Not _isPaused Then
                StartRecordingAsync()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Besides storing the filter, this switches the selection to the first format the filter
    ''' allows.
    ''' </summary>
    Public Sub RestrictFormats(filter As Func(Of AudioFormat, Boolean)) Implements IAudioSource.RestrictFormats
        _formatFilter = filter

        ' select the first format allowed by the filter
        Dim allowedFormat = GetAudioSourceFormats().FirstOrDefault()
        ' When the first allowed result equals AudioFormat.Empty, the previous selection is kept.
        If Not allowedFormat.Equals(AudioFormat.Empty) Then
            _selectedFormat = allowedFormat
        End If
    End Sub

    Public Function PauseAudio() As Task Implements IAudioSource.PauseAudio
        _isPaused = True
        SyncLock _waveInLock
            ' The device is stopped but not disposed, so ResumeAudio can restart it. Without a
            ' device, only the flag changes.
            _waveIn?.StopRecording()
        End SyncLock
        Return Task.CompletedTask
    End Function

    Public Function ResumeAudio() As Task Implements IAudioSource.ResumeAudio
        _isPaused = False
        SyncLock _waveInLock
            If _waveIn Is Nothing Then
                ' Rebuilds the device after CloseAudio has disposed it.
                EnsureWaveIn()
            End If
            StartRecordingAsync()
        End SyncLock
        Return Task.CompletedTask
    End Function

    Public Function StartAudio() As Task Implements IAudioSource.StartAudio
        _isPaused = False
        EnsureWaveIn()
        StartRecordingAsync()
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' _isPaused is left as it was. A later StartAudio or ResumeAudio creates a new device.
    ''' </summary>
    Public Function CloseAudio() As Task Implements IAudioSource.CloseAudio
        SyncLock _waveInLock
            If _waveIn IsNot Nothing Then
                _waveIn.StopRecording()
                RemoveHandler _waveIn.DataAvailable, AddressOf OnWaveInDataAvailable
                RemoveHandler _waveIn.RecordingStopped, AddressOf OnWaveInStopped
                _waveIn.Dispose()
                _waveIn = Nothing
            End If
        End SyncLock
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Externally produced samples are passed on unchanged. No encoded event is raised for them,
    ''' and a null array is ignored.
    ''' </summary>
    Public Sub ExternalAudioSourceRawSample(samplingRate As AudioSamplingRatesEnum, durationMilliseconds As UInteger, sample As Short()) Implements IAudioSource.ExternalAudioSourceRawSample
        If sample Is Nothing Then Return
        RaiseEvent OnAudioSourceRawSample(samplingRate, durationMilliseconds, sample)
    End Sub

    ''' <summary>
    ''' Cancel only signals; the playback loop notices it at the top of its next frame. Clearing the
    ''' field makes repeated calls do nothing.
    ''' </summary>
    Public Sub StopAudioFile() Implements IAudioSource.StopAudioFile
        If _playbackCts IsNot Nothing Then
            _playbackCts.Cancel()
            _playbackCts.Dispose()
            _playbackCts = Nothing
        End If
    End Sub

    Private Sub PlayAudioFileInternal(path As String, token As CancellationToken)
        ' The microphone is resumed afterwards only if this method paused it. A source the caller
        ' had paused stays paused.
        Dim wasPaused = _isPaused
        Try
            If Not wasPaused Then PauseAudio().Wait()
            Using reader As New AudioFileReader(path)
                ' Set up resampling to 8kHz
                ' The file is resampled to 8 kHz whatever its own rate is.
                Dim resampling As ISampleProvider = New WdlResamplingSampleProvider(reader, 8000)
                ' AudioFileReader yields float samples; resampling changes only the rate, so the
                ' channel count can still exceed one here.
                Dim monoProvider As ISampleProvider = resampling
                ' Convert to mono if needed
                If resampling.WaveFormat.Channels > 1 Then
                    ' Each output sample is half the left plus half the right.
                    monoProvider = New StereoToMonoSampleProvider(resampling) With {
                        .LeftVolume = 0.5F,
                        .RightVolume = 0.5F
                    }
                End If
                ' Prepare frame buffer (20ms: 160 samples)
                Dim frame(0 To 159) As Single
                ' The 160-sample frame is 20 ms at 8 kHz. The stopwatch measures the wall time
                ' that the frames are paced against.
                Dim pacingClock = Stopwatch.StartNew()
                Dim elapsedTicks As Long = 0

                While True
                    ' Cancellation Check
                    If token.IsCancellationRequested Then Exit While

                    ' Read next frame from audio file
                    Dim samplesRead = monoProvider.Read(frame, 0, frame.Length)

                    ' The last frame may be short. For example, 100 samples is reported as 12 ms,
                    ' because integer division truncates 12.5.
                    If samplesRead = 0 Then Exit While

                    ' Convert to 16-bit PCM samples
                    Dim pcmSamples(0 To samplesRead - 1) As Short
                    For i = 0 To samplesRead - 1
                        ' Clamping to [-1, 1] keeps the scaled value within Short, so 1.0 maps to
                        ' 32767 and -1.0 to -32767.
                        Dim sample As Single = Math.Max(Math.Min(frame(i), 1.0F), -1.0F)
                        pcmSamples(i) = CShort(sample * Short.MaxValue)
                    Next
                    ' Raw Sample Event
                    RaiseEvent OnAudioSourceRawSample(AudioSamplingRatesEnum.Rate8KHz, CType(samplesRead * 1000L \ 8000, UInteger), pcmSamples)

                    ' Encode
                    Dim encoded(0 To samplesRead - 1) As Byte
                    If _selectedFormat.Codec = AudioCodecsEnum.PCMA Then
                        For i = 0 To samplesRead - 1
                            encoded(i) = ALawEncoder.LinearToALawSample(pcmSamples(i))
                        Next
                    Else
                        For i = 0 To samplesRead - 1
                            encoded(i) = MuLawEncoder.LinearToMuLawSample(pcmSamples(i))
                        Next
                    End If
                    ' Bytes Event
                    RaiseEvent OnAudioSourceEncodedSample(CType(samplesRead, UInteger), encoded)

                    ' Wait to maintain real-time playback (keeps RTP pacing)
                    elapsedTicks += (samplesRead * TimeSpan.TicksPerSecond \ 8000)
                    ' elapsedTicks is media time sent so far, and a 160-sample frame adds 200,000
                    ' ticks (20 ms). Sleeping until wall time catches up prevents drift. When the
                    ' loop falls behind, it sends the next frames without waiting.
                    Dim delay = elapsedTicks - pacingClock.Elapsed.Ticks
                    If delay > 0 Then Thread.Sleep(TimeSpan.FromTicks(delay))
                End While
            End Using
        Catch ex As Exception
            ' Errors are reported as a message only, and the Finally block still resumes the
            ' microphone.
            RaiseEvent OnAudioSourceError(ex.Message)
        Finally
            If Not wasPaused Then ResumeAudio().Wait()
        End Try
    End Sub

    Public Async Function PlayAudioFileAsync(path As String) As Task Implements IAudioSource.PlayAudioFileAsync
        If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then
            RaiseEvent OnAudioSourceError("Audio file not found.")
            Return
        End If

        ' Stop any current playback, and let it end, so that it has given the microphone back
        ' before this playback looks at whether the microphone runs.
        Dim previousPlayback = _playbackTask
        StopAudioFile()
        If previousPlayback IsNot Nothing Then
            ' WhenAny waits for the previous task to end without rethrowing its fault or
            ' cancellation.
            Await Task.WhenAny(previousPlayback)
        End If

        ' Prepare Cancellation Token
        _playbackCts = New CancellationTokenSource()
        Dim token = _playbackCts.Token

        ' Play the Audio File on a Background thread to avoid blocking caller
        _playbackTask = Task.Run(Sub() PlayAudioFileInternal(path, token), token)
        ' The caller's task completes when the file ends or is stopped. If the token is cancelled
        ' before Task.Run starts the work, this Await throws.
        Await _playbackTask
    End Function

    Public Function HasEncodedAudioSubscribers() As Boolean Implements IAudioSource.HasEncodedAudioSubscribers
        ' Returns True whether or not any handler is attached.
        Return True
    End Function

    Public Function IsAudioSourcePaused() As Boolean Implements IAudioSource.IsAudioSourcePaused
        Return _isPaused
    End Function

    Private Sub StartRecordingAsync()
        ' The device is copied before the task starts, so the task uses that device even if
        ' CloseAudio clears the field. A failure to start is raised as an error event instead of
        ' reaching the caller.
        Dim waveIn = _waveIn
        If waveIn Is Nothing Then Return
        Task.Factory.StartNew(Sub()
                                  Try
                                      waveIn.StartRecording()
                                  Catch ex As Exception
                                      RaiseEvent OnAudioSourceError(ex.Message)
                                  End Try
                              End Sub)
    End Sub
End Class
