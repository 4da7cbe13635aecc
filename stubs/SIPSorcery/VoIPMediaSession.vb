' Stand-in for the SIPSorcery library (SIPSorcery.Media): the media session of a call. SDP offer and
' answer (PCMU, PCMA, telephone-event), RTP audio between the audio source/sink and the far end,
' and RFC 2833 telephone events both ways.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports SIPSorcery.SIP
Imports SIPSorceryMedia.Abstractions

Namespace SIPSorcery.Media

    Public Class MediaEndPoints
        Public Property AudioSource As IAudioSource
        Public Property AudioSink As IAudioSink
    End Class

    Public Class VoIPMediaSession
        Private Const DtmfPayloadType As Integer = 101
        Private Const ClockRate As Integer = 8000
        ''' <summary>A sent event: 4 packets 50 ms apart (400 RTP units each), then 3 end packets.</summary>
        Private Const DtmfStepUnits As Integer = 400

        Public ReadOnly Property Media As MediaEndPoints
        ''' <summary>Take RTP from any address, not only the one the far end's SDP named.</summary>
        Public Property AcceptRtpFromAny As Boolean

        ''' <summary>Our direction: sendrecv, or sendonly while we hold the call.</summary>
        Friend LocalDirection As String = "sendrecv"
        ''' <summary>Called once per received telephone event (code, duration).</summary>
        Friend OnDtmf As Action(Of Byte, Integer)

        Private ReadOnly _lock As New Object()
        Private _socket As UdpClient
        Private _remote As IPEndPoint
        Private _remoteDirection As String = "sendrecv"
        Private _audioPT As Integer = -1
        Private _dtmfPT As Integer = DtmfPayloadType
        Private ReadOnly _ssrc As UInteger
        Private _seq As Integer
        ''' <summary>The RTP clock, unwrapped; sent as its low 32 bits.</summary>
        Private _clock As Long
        Private ReadOnly _sessionId As Integer
        Private _version As Integer
        Private _started As Boolean
        Private _closed As Boolean
        Private _lastDtmfTimestamp As Long = -1

        Public Sub New(media As MediaEndPoints)
            Me.Media = If(media, New MediaEndPoints())
            Dim rnd As New Random(Guid.NewGuid().GetHashCode())
            _ssrc = CUInt(rnd.Next())
            _seq = rnd.Next(0, &HFFFF)
            _clock = rnd.Next()
            _sessionId = rnd.Next(1, Integer.MaxValue)
            _version = rnd.Next(1, 1000)
        End Sub

        Private Class SdpAudio
            Friend Address As IPAddress
            Friend Port As Integer
            Friend ReadOnly PayloadTypes As New List(Of Integer)
            Friend DtmfPT As Integer = -1
            Friend Direction As String = "sendrecv"
        End Class

        Private Shared Function ParseSdp(sdp As String) As SdpAudio
            Dim a As New SdpAudio()
            Dim inAudio = False, seenAudio = False
            For Each raw In sdp.Split(ControlChars.Lf)
                Dim line = raw.Trim()
                If line.StartsWith("m=") Then
                    inAudio = line.StartsWith("m=audio ") AndAlso Not seenAudio
                    If inAudio Then
                        seenAudio = True
                        Dim f = line.Substring(2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        a.Port = Integer.Parse(f(1))
                        a.PayloadTypes.AddRange(f.Skip(3).Select(Function(x) Integer.Parse(x)))
                    End If
                ElseIf Not seenAudio OrElse inAudio Then
                    If line.StartsWith("c=IN IP4 ") Then
                        a.Address = IPAddress.Parse(line.Substring(9).Split("/"c)(0).Trim())
                    ElseIf line.StartsWith("a=rtpmap:") AndAlso line.IndexOf("telephone-event", StringComparison.OrdinalIgnoreCase) > 0 Then
                        a.DtmfPT = Integer.Parse(line.Substring(9).Split(" "c)(0))
                    ElseIf line = "a=sendrecv" OrElse line = "a=sendonly" OrElse line = "a=recvonly" OrElse line = "a=inactive" Then
                        a.Direction = line.Substring(2)
                    End If
                End If
            Next
            If Not seenAudio Then Return Nothing
            Return a
        End Function

        ''' <summary>PCMU and PCMA, as far as the source (and the sink) allow, in the source's order.</summary>
        Private Function LocalCodecs() As List(Of AudioCodecsEnum)
            ' Only PCMU and PCMA are ever offered or accepted here, whatever else the audio source
            ' lists, while SIPSorcery's own VoIPMediaSession builds its audio track from every
            ' format the source reports, such as G722 or Opus.
            Dim codecs = If(Media.AudioSource?.GetAudioSourceFormats()?.Select(Function(f) f.Codec),
                            {AudioCodecsEnum.PCMU, AudioCodecsEnum.PCMA}).
                         Where(Function(c) c = AudioCodecsEnum.PCMU OrElse c = AudioCodecsEnum.PCMA).Distinct().ToList()
            Dim sinkFormats = Media.AudioSink?.GetAudioSinkFormats()
            If sinkFormats IsNot Nothing AndAlso sinkFormats.Count > 0 Then
                codecs = codecs.Where(Function(c) sinkFormats.Any(Function(f) f.Codec = c)).ToList()
            End If
            Return codecs
        End Function

        Private Function BuildSdp(localIp As IPAddress, payloadTypes As IEnumerable(Of Integer), dtmfPT As Integer, direction As String) As String
            SyncLock _lock
                If _socket Is Nothing Then
                    ' RTP alone runs on this one socket: no RTCP reports are sent and none are
                    ' read, unlike SIPSorcery's RTPSession, which keeps an RTCP session beside
                    ' each stream.
                    _socket = New UdpClient(New IPEndPoint(IPAddress.Any, 0))
                    Forget(Task.Run(AddressOf ReceiveLoop))
                End If
                _version += 1
            End SyncLock
            Dim port = CType(_socket.Client.LocalEndPoint, IPEndPoint).Port
            Dim pts = payloadTypes.ToList()
            If dtmfPT >= 0 Then pts.Add(dtmfPT)
            Dim sb As New StringBuilder()
            sb.Append("v=0" & vbCrLf)
            sb.Append($"o=- {_sessionId} {_version} IN IP4 {localIp}" & vbCrLf)
            sb.Append("s=-" & vbCrLf)
            sb.Append($"c=IN IP4 {localIp}" & vbCrLf)
            sb.Append("t=0 0" & vbCrLf)
            sb.Append($"m=audio {port} RTP/AVP {String.Join(" ", pts)}" & vbCrLf)
            For Each pt In payloadTypes
                sb.Append($"a=rtpmap:{pt} {CType(pt, AudioCodecsEnum)}/{ClockRate}" & vbCrLf)
            Next
            If dtmfPT >= 0 Then
                sb.Append($"a=rtpmap:{dtmfPT} telephone-event/{ClockRate}" & vbCrLf)
                sb.Append($"a=fmtp:{dtmfPT} 0-16" & vbCrLf)
            End If
            sb.Append("a=ptime:20" & vbCrLf)
            sb.Append($"a={direction}" & vbCrLf)
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The offer, the answer and the far end's answer are plain SDP text here, and the result
        ''' of applying one is a Boolean, where SIPSorcery's CreateOffer returns an SDP object and
        ''' its SetRemoteDescription takes an SDP object and returns a result value.
        ''' </summary>
        Friend Function CreateOffer(localIp As IPAddress) As String
            Return BuildSdp(localIp, LocalCodecs().Select(Function(c) CInt(c)), DtmfPayloadType, LocalDirection)
        End Function

        ''' <summary>Our answer to the far end's offer (first offered codec we have), or Nothing if none fits.</summary>
        Friend Function CreateAnswer(offer As String, localIp As IPAddress) As String
            Dim remote = ParseSdp(offer)
            If remote Is Nothing OrElse Not Apply(remote) Then Return Nothing
            Dim direction = LocalDirection
            Select Case remote.Direction
                Case "sendonly" : direction = If(direction = "sendrecv", "recvonly", "inactive")
                Case "recvonly" : direction = If(direction = "sendrecv" OrElse direction = "sendonly", "sendonly", "inactive")
                Case "inactive" : direction = "inactive"
            End Select
            Return BuildSdp(localIp, {_audioPT}, remote.DtmfPT, direction)
        End Function

        ''' <summary>The far end's answer to our offer.</summary>
        Friend Function SetRemoteDescription(answer As String) As Boolean
            Dim remote = If(answer Is Nothing, Nothing, ParseSdp(answer))
            Return remote IsNot Nothing AndAlso Apply(remote)
        End Function

        ''' <summary>Takes the far end's address, codec, event payload type and direction.</summary>
        Private Function Apply(remote As SdpAudio) As Boolean
            Dim local = LocalCodecs().Select(Function(c) CInt(c))
            Dim pt = remote.PayloadTypes.Where(Function(p) local.Contains(p)).DefaultIfEmpty(-1).First()
            If pt < 0 Then Return False
            Dim changed As Boolean
            SyncLock _lock
                _remote = If(remote.Port > 0 AndAlso remote.Address IsNot Nothing AndAlso Not remote.Address.Equals(IPAddress.Any),
                             New IPEndPoint(remote.Address, remote.Port), Nothing)
                _remoteDirection = remote.Direction
                _dtmfPT = If(remote.DtmfPT >= 0, remote.DtmfPT, DtmfPayloadType)
                changed = pt <> _audioPT
                _audioPT = pt
            End SyncLock
            If changed AndAlso _started Then ApplyFormat()
            Return True
        End Function

        Private Sub ApplyFormat()
            Dim format As New AudioFormat(CType(_audioPT, AudioCodecsEnum), _audioPT, ClockRate, 1, Nothing)
            Media.AudioSource?.SetAudioSourceFormat(format)
            Media.AudioSink?.SetAudioSinkFormat(format)
        End Sub

        ''' <summary>The call starts: negotiated format to source and sink, both started.</summary>
        Friend Async Function StartAsync() As Task
            SyncLock _lock
                If _started OrElse _closed OrElse _audioPT < 0 Then Return
                _started = True
            End SyncLock
            ApplyFormat()
            If Media.AudioSink IsNot Nothing Then Await Media.AudioSink.StartAudioSink()
            If Media.AudioSource IsNot Nothing Then
                AddHandler Media.AudioSource.OnAudioSourceEncodedSample, AddressOf OnEncodedSample
                Await Media.AudioSource.StartAudio()
            End If
        End Function

        ''' <summary>The call ends: source and sink closed, RTP socket closed.</summary>
        Friend Sub Close()
            SyncLock _lock
                If _closed Then Return
                _closed = True
            End SyncLock
            If Media.AudioSource IsNot Nothing Then
                RemoveHandler Media.AudioSource.OnAudioSourceEncodedSample, AddressOf OnEncodedSample
                Forget(Media.AudioSource.CloseAudio())
            End If
            If Media.AudioSink IsNot Nothing Then Forget(Media.AudioSink.CloseAudioSink())
            _socket?.Close()
        End Sub

        Private Function Sending() As Boolean
            Return _remote IsNot Nothing AndAlso Not _closed AndAlso
                (LocalDirection = "sendrecv" OrElse LocalDirection = "sendonly") AndAlso
                (_remoteDirection = "sendrecv" OrElse _remoteDirection = "recvonly")
        End Function

        Private Sub OnEncodedSample(durationRtpUnits As UInteger, sample As Byte())
            SyncLock _lock
                Dim timestamp = _clock
                _clock += durationRtpUnits
                If Sending() AndAlso _audioPT >= 0 Then SendRtp(_audioPT, False, timestamp, sample)
            End SyncLock
        End Sub

        ''' <summary>One RTP packet: V=2, marker, payload type, next sequence number, timestamp, our SSRC.</summary>
        Private Sub SendRtp(payloadType As Integer, marker As Boolean, timestamp As Long, payload As Byte())
            Dim packet(11 + payload.Length) As Byte
            packet(0) = &H80
            packet(1) = CByte(If(marker, &H80, 0) Or payloadType)
            _seq = (_seq + 1) And &HFFFF
            packet(2) = CByte(_seq >> 8) : packet(3) = CByte(_seq And &HFF)
            Dim ts = CUInt(timestamp And &HFFFFFFFFL)
            For i = 0 To 3
                packet(4 + i) = CByte((ts >> (24 - 8 * i)) And &HFF)
                packet(8 + i) = CByte((_ssrc >> (24 - 8 * i)) And &HFF)
            Next
            payload.CopyTo(packet, 12)
            Try
                _socket.Send(packet, packet.Length, _remote)
            Catch
            End Try
        End Sub

        Private Async Function ReceiveLoop() As Task
            While Not _closed
                Try
                    Dim result = Await _socket.ReceiveAsync()
                    OnRtp(result.Buffer, result.RemoteEndPoint)
                Catch
                End Try
            End While
        End Function

        Private Sub OnRtp(buf As Byte(), from As IPEndPoint)
            If buf.Length < 12 OrElse (buf(0) >> 6) <> 2 Then Return
            If Not AcceptRtpFromAny AndAlso Not from.Equals(_remote) Then Return
            Dim pt = buf(1) And &H7F
            Dim timestamp = (CUInt(buf(4)) << 24) Or (CUInt(buf(5)) << 16) Or (CUInt(buf(6)) << 8) Or buf(7)
            Dim offset = 12 + 4 * (buf(0) And &HF)
            If (buf(0) And &H10) <> 0 AndAlso buf.Length >= offset + 4 Then offset += 4 + 4 * ((CInt(buf(offset + 2)) << 8) Or buf(offset + 3))
            Dim length = buf.Length - offset
            If (buf(0) And &H20) <> 0 Then length -= buf(buf.Length - 1)
            If length <= 0 Then Return
            Dim payload(length - 1) As Byte
            Array.Copy(buf, offset, payload, 0, length)
            If pt = _dtmfPT OrElse pt = DtmfPayloadType Then
                ' One event per timestamp: its first packet raises it, the repeats and end packets do not.
                If length < 4 OrElse OnDtmf Is Nothing Then Return   ' not yet heard: a later packet of the event raises it
                SyncLock _lock
                    If timestamp = _lastDtmfTimestamp Then Return
                    _lastDtmfTimestamp = timestamp
                End SyncLock
                OnDtmf?.Invoke(payload(0), (CInt(payload(2)) << 8) Or payload(3))
            ElseIf pt = AudioCodecsEnum.PCMU OrElse pt = AudioCodecsEnum.PCMA Then
                If _started AndAlso Not _closed Then Media.AudioSink?.GotAudioRtp(pt, timestamp, payload)
            End If
        End Sub

        ''' <summary>
        ''' Sends one RFC 2833 event: a start packet with the marker, repeats every 50 ms, then three
        ''' end packets, all with one timestamp. Audio goes on meanwhile.
        ''' </summary>
        Friend Async Function SendDtmfAsync(tone As Byte) As Task
            Dim timestamp As Long
            SyncLock _lock
                If _remote Is Nothing OrElse _closed Then Throw New InvalidOperationException("The call has no media to send DTMF on.")
                timestamp = _clock
            End SyncLock
            Const Steps As Integer = 4
            For i = 1 To Steps + 3
                Dim ended = i > Steps
                Dim duration = DtmfStepUnits * Math.Min(i, Steps)
                SyncLock _lock
                    If _closed Then Return
                    SendRtp(_dtmfPT, i = 1, timestamp, {tone, CByte(If(ended, &H80, 0) Or 10), CByte(duration >> 8), CByte(duration And &HFF)})
                End SyncLock
                If i < Steps Then Await Task.Delay(50)
            Next
            SyncLock _lock
                _clock = Math.Max(_clock, timestamp + DtmfStepUnits * Steps)
            End SyncLock
        End Function
    End Class

End Namespace
