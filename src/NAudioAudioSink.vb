Imports NAudio.Codecs
Imports NAudio.Wave
Imports SIPSorceryMedia.Abstractions

''' <summary>
''' Plays the far end's audio on the speaker: each received PCMU or PCMA payload is decoded to 8 kHz
''' 16-bit mono PCM into a buffer that a WaveOutEvent plays. Payloads of other types (such as
''' telephone-events) and those that arrive before the start or while paused are dropped.
''' </summary>
Friend Class NAudioAudioSink
    Implements IAudioSink

    ' Static RTP payload types (RFC 3551).
    Private Const PcmuPayloadType As Integer = 0
    Private Const PcmaPayloadType As Integer = 8

    Private ReadOnly _lock As New Object
    Private ReadOnly _supportedFormats As List(Of AudioFormat) = New List(Of AudioFormat) From {
        New AudioFormat(AudioCodecsEnum.PCMU, PcmuPayloadType, 8000, 1, String.Empty),
        New AudioFormat(AudioCodecsEnum.PCMA, PcmaPayloadType, 8000, 1, String.Empty)
    }
    Private ReadOnly _buffer As New BufferedWaveProvider(New WaveFormat(8000, 16, 1)) With {
        .DiscardOnBufferOverflow = True
    }
    Private _formatFilter As Func(Of AudioFormat, Boolean)
    Private _waveOut As WaveOutEvent
    Private _isPaused As Boolean

    Public Function GetAudioSinkFormats() As List(Of AudioFormat) Implements IAudioSink.GetAudioSinkFormats
        If _formatFilter Is Nothing Then Return _supportedFormats.ToList()
        Return _supportedFormats.Where(Function(f) _formatFilter(f)).ToList()
    End Function

    ''' <summary>
    ''' Nothing to keep: each packet is decoded by its own payload type, so a format change in the
    ''' middle of a call is followed anyway.
    ''' </summary>
    Public Sub SetAudioSinkFormat(audioFormat As AudioFormat) Implements IAudioSink.SetAudioSinkFormat
    End Sub

    Public Sub RestrictFormats(filter As Func(Of AudioFormat, Boolean)) Implements IAudioSink.RestrictFormats
        _formatFilter = filter
    End Sub

    ''' <summary>The payload type says how the payload is encoded: 0 mu-law, 8 a-law.</summary>
    Public Sub GotAudioRtp(payloadType As Integer, timestamp As UInteger, payload As Byte()) Implements IAudioSink.GotAudioRtp
        If payload Is Nothing OrElse payload.Length = 0 Then Return
        If payloadType <> PcmuPayloadType AndAlso payloadType <> PcmaPayloadType Then Return
        If _waveOut Is Nothing OrElse _isPaused Then Return

        Dim pcm(payload.Length * 2 - 1) As Byte
        For i = 0 To payload.Length - 1
            Dim sample As Short = If(payloadType = PcmuPayloadType,
                MuLawDecoder.MuLawToLinearSample(payload(i)),
                ALawDecoder.ALawToLinearSample(payload(i)))
            pcm(2 * i) = CByte(sample And &HFF)
            pcm(2 * i + 1) = CByte((sample >> 8) And &HFF)
        Next
        _buffer.AddSamples(pcm, 0, pcm.Length)
    End Sub

    Public Function StartAudioSink() As Task Implements IAudioSink.StartAudioSink
        SyncLock _lock
            If _waveOut Is Nothing Then
                _waveOut = New WaveOutEvent()
                _waveOut.Init(_buffer)
            End If
            _isPaused = False
            _waveOut.Play()
        End SyncLock
        Return Task.CompletedTask
    End Function

    ''' <summary>Stops the speaker and drops what is still buffered.</summary>
    Public Function PauseAudioSink() As Task Implements IAudioSink.PauseAudioSink
        SyncLock _lock
            _isPaused = True
            _waveOut?.Stop()
            _buffer.ClearBuffer()
        End SyncLock
        Return Task.CompletedTask
    End Function

    Public Function ResumeAudioSink() As Task Implements IAudioSink.ResumeAudioSink
        SyncLock _lock
            _isPaused = False
            _waveOut?.Play()
        End SyncLock
        Return Task.CompletedTask
    End Function

    Public Function CloseAudioSink() As Task Implements IAudioSink.CloseAudioSink
        SyncLock _lock
            If _waveOut IsNot Nothing Then
                _waveOut.Stop()
                _waveOut.Dispose()
                ' A later start creates a new speaker.
                _waveOut = Nothing
            End If
            _buffer.ClearBuffer()
        End SyncLock
        Return Task.CompletedTask
    End Function
End Class
