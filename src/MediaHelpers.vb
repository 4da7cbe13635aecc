Imports SIPSorcery.Media

''' <summary>
''' Builds the media session of one call: the microphone or a played file as its source
''' (NAudioAudioSource) and the speaker as its sink (NAudioAudioSink).
''' </summary>
Friend Module MediaHelpers
    Public Function CreateMediaSession() As VoIPMediaSession
        Return New VoIPMediaSession(New MediaEndPoints With {
            .AudioSource = New NAudioAudioSource(),
            .AudioSink = New NAudioAudioSink()
        })
    End Function
End Module
