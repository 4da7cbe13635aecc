' Stand-in for the SIPSorcery library (SIPSorcery.SIP): the dialog of a call and digest
' authentication (RFC 2617 MD5, qop=auth) of requests challenged with 401 or 407.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports SIPSorcery.Media

Namespace SIPSorcery.SIP

    ''' <summary>
    ''' A confirmed call leg: Call-ID and tags, the remote target and route set, our CSeq, and the
    ''' media session that belongs to it.
    ''' </summary>
    Public Class SIPDialogue
        Friend CallId As String
        Friend LocalTag As String
        Friend RemoteTag As String
        Friend LocalURI As SIPURI
        Friend RemoteURI As SIPURI
        Friend RemoteTarget As SIPURI
        ''' <summary>Route header values, in the order our requests carry them.</summary>
        Friend ReadOnly RouteSet As New List(Of String)
        Friend CSeq As Integer
        ''' <summary>The protocol the dialog was made over, used when a next-hop URI names none.</summary>
        Friend Protocol As SIPProtocolsEnum
        Friend Media As VoIPMediaSession
        ''' <summary>Set while a blind transfer of this leg runs: the far end's BYE then ends it quietly.</summary>
        Friend Transferring As Boolean
        ''' <summary>Sees each NOTIFY of the dialog (the transport's handler answers it).</summary>
        Friend NotifyObserver As Action(Of SIPRequest)

        Private Shared Function ContactOf(msg As SIPMessage, fallback As SIPURI) As SIPURI
            If msg.Header.Contacts.Count = 0 Then Return fallback
            Return SIPNameAddr.Parse(Of SIPNameAddr)(msg.Header.Contacts(0)).URI
        End Function

        ''' <summary>Our INVITE and its 2xx: the route set is the Record-Route reversed.</summary>
        Friend Shared Function ForClient(invite As SIPRequest, ok As SIPResponse, protocol As SIPProtocolsEnum) As SIPDialogue
            Dim d As New SIPDialogue With {.CallId = invite.Header.CallId, .LocalTag = invite.Header.From.Tag,
                .RemoteTag = ok.Header.To.Tag, .LocalURI = invite.Header.From.URI, .RemoteURI = invite.Header.To.URI,
                .RemoteTarget = ContactOf(ok, invite.URI), .CSeq = invite.Header.CSeq, .Protocol = protocol}
            d.RouteSet.AddRange(Enumerable.Reverse(ok.Header.RecordRoutes))
            Return d
        End Function

        ''' <summary>The far end's INVITE and our 2xx: the route set is the Record-Route as received.</summary>
        Friend Shared Function ForServer(invite As SIPRequest, ok As SIPResponse) As SIPDialogue
            Dim d As New SIPDialogue With {.CallId = invite.Header.CallId, .LocalTag = ok.Header.To.Tag,
                .RemoteTag = invite.Header.From.Tag, .LocalURI = invite.Header.To.URI, .RemoteURI = invite.Header.From.URI,
                .RemoteTarget = ContactOf(invite, invite.Header.From.URI), .CSeq = 100, .Protocol = invite.Channel.Protocol}
            d.RouteSet.AddRange(invite.Header.RecordRoutes)
            Return d
        End Function

        Friend Function Matches(req As SIPRequest) As Boolean
            Return req.Header.CallId = CallId AndAlso req.Header.To.Tag = LocalTag AndAlso req.Header.From.Tag = RemoteTag
        End Function

        ''' <summary>An in-dialog request; CSeq is the next one unless given (ACK).</summary>
        Friend Function CreateRequest(method As SIPMethodsEnum, Optional fixedCSeq As Integer = 0) As SIPRequest
            If fixedCSeq = 0 Then
                CSeq += 1
                fixedCSeq = CSeq
            End If
            Dim req As New SIPRequest(method, RemoteTarget)
            With req.Header
                .From = New SIPFromHeader With {.URI = LocalURI}
                .From.Tag = LocalTag
                .To = New SIPToHeader With {.URI = RemoteURI}
                .To.Tag = RemoteTag
                .CallId = CallId
                .CSeq = fixedCSeq
                .CSeqMethod = method
                .Routes.AddRange(RouteSet)
            End With
            Return req
        End Function

        ''' <summary>Loose routing: the first route if there is one, else the remote target.</summary>
        Friend Function NextHop() As SIPEndPoint
            Dim uri = If(RouteSet.Count > 0, SIPNameAddr.Parse(Of SIPNameAddr)(RouteSet(0)).URI, RemoteTarget)
            Dim ep As New SIPEndPoint(uri)
            If Not uri.Parameters.ContainsKey("transport") Then ep.Protocol = Protocol
            Return ep
        End Function
    End Class

    Friend Module SIPDigest

        Private Function Md5Hex(text As String) As String
            Using md5 = System.Security.Cryptography.MD5.Create()
                Return String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>
        ''' The request again with credentials for the 401/407 challenge: CSeq+1, no Via (a new
        ''' branch is added when sent). Nothing when there is no challenge to answer.
        ''' </summary>
        Friend Function Authorize(req As SIPRequest, challenge As SIPResponse, user As String, password As String) As SIPRequest
            Dim proxy = challenge.StatusCode = 407
            Dim text = challenge.Header.GetValue(If(proxy, "Proxy-Authenticate", "WWW-Authenticate"))
            If text Is Nothing OrElse user Is Nothing Then Return Nothing
            Dim p As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each m As Match In Regex.Matches(text, "(\w+)\s*=\s*(?:""([^""]*)""|([^,\s]+))")
                p(m.Groups(1).Value) = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
            Next
            Dim realm = If(p.ContainsKey("realm"), p("realm"), "")
            Dim nonce = If(p.ContainsKey("nonce"), p("nonce"), "")
            Dim uri = req.URI.ToString()
            Dim ha1 = Md5Hex($"{user}:{realm}:{If(password, "")}")
            Dim ha2 = Md5Hex($"{req.Method}:{uri}")
            Dim qopAuth = p.ContainsKey("qop") AndAlso p("qop").Split(","c).Any(Function(q) q.Trim() = "auth")
            Dim cnonce = NewTag()
            Dim value As String
            If qopAuth Then
                value = $"Digest username=""{user}"", realm=""{realm}"", nonce=""{nonce}"", uri=""{uri}"", response=""{Md5Hex($"{ha1}:{nonce}:00000001:{cnonce}:auth:{ha2}")}"", algorithm=MD5, qop=auth, nc=00000001, cnonce=""{cnonce}"""
            Else
                value = $"Digest username=""{user}"", realm=""{realm}"", nonce=""{nonce}"", uri=""{uri}"", response=""{Md5Hex($"{ha1}:{nonce}:{ha2}")}"", algorithm=MD5"
            End If
            If p.ContainsKey("opaque") Then value &= $", opaque=""{p("opaque")}"""
            Dim again = req.Copy()
            again.Header.Vias.Clear()
            again.Header.CSeq += 1
            again.Header.SetValue(If(proxy, "Proxy-Authorization", "Authorization"), value)
            Return again
        End Function

        ''' <summary>
        ''' Sends a request and, when it is challenged (the INVITE transaction has ACKed the 401/407),
        ''' sends it once more with credentials. onSending sees each request before it goes.
        ''' </summary>
        Friend Async Function SendWithAuthAsync(transport As SIPTransport, req As SIPRequest, dest As SIPEndPoint, user As String, password As String,
                                                Optional onProvisional As Action(Of SIPResponse) = Nothing,
                                                Optional onSending As Action(Of SIPRequest) = Nothing) As Task(Of SIPResponse)
            For attempt = 1 To 2
                onSending?.Invoke(req)
                Dim resp = Await transport.SendRequestAsync(req, dest, onProvisional)
                If attempt = 2 OrElse resp Is Nothing OrElse (resp.StatusCode <> 401 AndAlso resp.StatusCode <> 407) Then Return resp
                Dim again = Authorize(req, resp, user, password)
                If again Is Nothing Then Return resp
                req = again
            Next
            Return Nothing
        End Function
    End Module

End Namespace
