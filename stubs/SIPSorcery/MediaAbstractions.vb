' Stand-in for the SIPSorcery library (SIPSorceryMedia.Abstractions): the audio source and sink
' contracts that SoftPhoneApp's NAudioAudioSource and speaker sink implement, with the format types.
Namespace SIPSorceryMedia.Abstractions

    Public Enum AudioCodecsEnum
        PCMU = 0
        PCMA = 8
    End Enum

    Public Enum AudioSamplingRatesEnum
        Rate8KHz = 8000
    End Enum

    ''' <summary>
    ''' An audio format: codec, RTP payload type, clock rate, channels and fmtp parameters. The
    ''' default value is Empty.
    ''' </summary>
    Public Structure AudioFormat
        Public Shared ReadOnly Empty As AudioFormat = New AudioFormat()

        Public ReadOnly Property Codec As AudioCodecsEnum
        Public ReadOnly Property FormatID As Integer
        Public ReadOnly Property ClockRate As Integer
        Public ReadOnly Property ChannelCount As Integer
        Public ReadOnly Property Parameters As String

        Public Sub New(codec As AudioCodecsEnum, formatID As Integer, clockRate As Integer, channelCount As Integer, parameters As String)
            Me.Codec = codec
            Me.FormatID = formatID
            Me.ClockRate = clockRate
            Me.ChannelCount = channelCount
            Me.Parameters = parameters
        End Sub
    End Structure

    ''' <summary>One encoded audio frame.</summary>
    Public Class EncodedAudioFrame
        Public Property AudioFormat As AudioFormat
        Public Property DurationMilliSeconds As UInteger
        Public Property EncodedAudio As Byte()
    End Class

    Public Delegate Sub EncodedSampleDelegate(durationRtpUnits As UInteger, sample As Byte())
    Public Delegate Sub RawAudioSampleDelegate(samplingRate As AudioSamplingRatesEnum, durationMilliseconds As UInteger, sample As Short())
    Public Delegate Sub SourceErrorDelegate(errorMessage As String)

    ''' <summary>What the media session takes its outgoing audio from.</summary>
    Public Interface IAudioSource
        Event OnAudioSourceEncodedSample As EncodedSampleDelegate
        Event OnAudioSourceEncodedFrameReady As Action(Of EncodedAudioFrame)
        Event OnAudioSourceRawSample As RawAudioSampleDelegate
        Event OnAudioSourceError As SourceErrorDelegate
        Function GetAudioSourceFormats() As List(Of AudioFormat)
        Sub SetAudioSourceFormat(audioFormat As AudioFormat)
        Sub RestrictFormats(filter As Func(Of AudioFormat, Boolean))
        Function PauseAudio() As Task
        Function ResumeAudio() As Task
        Function StartAudio() As Task
        Function CloseAudio() As Task
        Sub ExternalAudioSourceRawSample(samplingRate As AudioSamplingRatesEnum, durationMilliseconds As UInteger, sample As Short())
        Sub StopAudioFile()
        Function PlayAudioFileAsync(path As String) As Task
        Function HasEncodedAudioSubscribers() As Boolean
        Function IsAudioSourcePaused() As Boolean
    End Interface

    ''' <summary>Where the media session hands the far end's audio.</summary>
    Public Interface IAudioSink
        Function GetAudioSinkFormats() As List(Of AudioFormat)
        Sub SetAudioSinkFormat(audioFormat As AudioFormat)
        Sub RestrictFormats(filter As Func(Of AudioFormat, Boolean))
        ''' <summary>One received RTP audio payload, still encoded in the negotiated format.</summary>
        Sub GotAudioRtp(payloadType As Integer, timestamp As UInteger, payload As Byte())
        Function StartAudioSink() As Task
        Function PauseAudioSink() As Task
        Function ResumeAudioSink() As Task
        Function CloseAudioSink() As Task
    End Interface

End Namespace
