' Stand-in for the SIPSorcery library (SIPSorcery.SIP.App): the registration agent and the call
' user agent (outgoing and incoming calls, hang-up, blind transfer, hold, DTMF).
Imports System.Threading
Imports SIPSorcery.Media

Namespace SIPSorcery.SIP.App

    ''' <summary>
    ''' Registers a user with the server: REGISTER to the outbound proxy (else the server), answering
    ''' the digest challenge, again before the granted expiry runs out, and after a failure.
    ''' </summary>
    Public Class SIPRegistrationUserAgent
        Private Const RequestedExpiry As Integer = 3600
        Private Const RetrySeconds As Integer = 30
        Private Const UnregisterWaitMs As Integer = 2000
        Private ReadOnly _transport As SIPTransport
        Private ReadOnly _user As String
        Private ReadOnly _password As String
        Private ReadOnly _server As SIPURI
        Private ReadOnly _callId As String = NewId()
        Private ReadOnly _fromTag As String = NewTag()
        Private _cseq As Integer
        Private _cts As CancellationTokenSource
        Private _registered As Boolean

        Public Property OutboundProxy As SIPEndPoint
        ''' <summary>When Nothing, the Contact carries the local address that routes to the server.</summary>
        Public Property ContactURI As SIPURI

        Public Event RegistrationSuccessful As Action(Of SIPURI, SIPResponse)
        Public Event RegistrationFailed As Action(Of SIPURI, SIPResponse, String)

        Public Sub New(sipTransport As SIPTransport, username As String, password As String, server As SIPURI)
            _transport = sipTransport
            _user = username
            _password = password
            _server = server
        End Sub

        Private ReadOnly Property AddressOfRecord As SIPURI
            Get
                Return New SIPURI With {.User = _user, .Host = _server.Host}
            End Get
        End Property

        Public Sub Start()
            _cts = New CancellationTokenSource()
            Dim token = _cts.Token
            Forget(Task.Run(Function() RunAsync(token)))
        End Sub

        ''' <summary>
        ''' Stops re-registering; with unregister, sends Expires 0 and waits up to 2 s for its answer.
        ''' The unregister runs on the thread pool, so that answering the challenge does not wait for
        ''' the caller's (UI) thread that is blocked here.
        ''' </summary>
        Public Sub [Stop](unregister As Boolean)
            _cts?.Cancel()
            If unregister AndAlso _registered Then
                _registered = False
                Try
                    Task.Run(Function() SendRegisterAsync(0)).Wait(UnregisterWaitMs)
                Catch
                End Try
            End If
        End Sub

        Private Async Function RunAsync(token As CancellationToken) As Task
            While Not token.IsCancellationRequested
                Dim delaySeconds = RetrySeconds
                Try
                    Dim resp = Await SendRegisterAsync(RequestedExpiry)
                    If token.IsCancellationRequested Then Return
                    If resp IsNot Nothing AndAlso resp.StatusCode >= 200 AndAlso resp.StatusCode < 300 Then
                        _registered = True
                        Dim granted = GrantedExpiry(resp)
                        delaySeconds = Math.Max(granted \ 2, granted - 30)
                        RaiseEvent RegistrationSuccessful(AddressOfRecord, resp)
                    Else
                        Dim reason = If(resp Is Nothing, "Registration timed out (no response from the server)", $"{resp.StatusCode} {resp.ReasonPhrase}")
                        RaiseEvent RegistrationFailed(AddressOfRecord, resp, reason)
                    End If
                Catch ex As Exception
                    If token.IsCancellationRequested Then Return
                    RaiseEvent RegistrationFailed(AddressOfRecord, Nothing, ex.Message)
                End Try
                Try
                    Await Task.Delay(Math.Max(1, delaySeconds) * 1000, token)
                Catch
                    Return
                End Try
            End While
        End Function

        Private Function SendRegisterAsync(expiry As Integer) As Task(Of SIPResponse)
            Dim dest = If(OutboundProxy, New SIPEndPoint(_server))
            Dim req As New SIPRequest(SIPMethodsEnum.REGISTER, New SIPURI With {.Host = _server.Host, .Port = _server.Port})
            Dim contact = If(ContactURI, _transport.ContactFor(_user, dest.Protocol, dest.EndPoint.Address))
            With req.Header
                .From = New SIPFromHeader With {.URI = AddressOfRecord}
                .From.Tag = _fromTag
                .To = New SIPToHeader With {.URI = AddressOfRecord}
                .CallId = _callId
                .CSeq = Interlocked.Increment(_cseq)
                .CSeqMethod = SIPMethodsEnum.REGISTER
                .Contacts.Add($"<{contact}>")
                .SetValue("Expires", expiry.ToString())
            End With
            Return SendWithAuthAsync(_transport, req, dest, _user, _password, Nothing, Sub(r) _cseq = Math.Max(_cseq, r.Header.CSeq))
        End Function

        ''' <summary>The expires of our Contact in the 2xx, else its Expires header, else what we asked.</summary>
        Private Function GrantedExpiry(resp As SIPResponse) As Integer
            Dim value As String = Nothing
            For Each c In resp.Header.Contacts
                Dim na = SIPNameAddr.Parse(Of SIPNameAddr)(c)
                If na.URI.User = _user AndAlso na.Params.TryGetValue("expires", value) Then Exit For
            Next
            If value Is Nothing Then value = resp.Header.GetValue("Expires")
            Dim seconds As Integer
            Return If(Integer.TryParse(value, seconds) AndAlso seconds > 0, seconds, RequestedExpiry)
        End Function
    End Class

    ''' <summary>The outgoing call that the client call events are about.</summary>
    Public Interface ISIPClientUserAgent
        ''' <summary>The INVITE as last sent (with credentials after a challenge).</summary>
        ReadOnly Property CallRequest As SIPRequest
        ''' <summary>The dialog once the call is answered, else Nothing.</summary>
        ReadOnly Property Dialogue As SIPDialogue
    End Interface

    Friend Class SIPClientUserAgent
        Implements ISIPClientUserAgent
        Friend Transport As SIPTransport
        Friend Dest As SIPEndPoint
        Friend Request As SIPRequest
        Friend Dialog As SIPDialogue
        Friend Cancelled As Boolean
        ''' <summary>The INVITE that got a provisional response, and the one already CANCELled.</summary>
        Friend Ringing As SIPRequest, CancelSent As SIPRequest

        Public ReadOnly Property CallRequest As SIPRequest Implements ISIPClientUserAgent.CallRequest
            Get
                Return Request
            End Get
        End Property

        Public ReadOnly Property Dialogue As SIPDialogue Implements ISIPClientUserAgent.Dialogue
            Get
                Return Dialog
            End Get
        End Property

        ''' <summary>
        ''' Ends the call attempt: a CANCEL goes once the INVITE in flight has had a provisional
        ''' response (now, or when one comes); a 2xx that still arrives is ACKed and BYEd.
        ''' </summary>
        Friend Sub Cancel()
            SyncLock Me
                Cancelled = True
                If Dialog IsNot Nothing OrElse Ringing Is Nothing OrElse Ringing IsNot Request OrElse CancelSent Is Request Then Return
                CancelSent = Request
            End SyncLock
            Forget(Transport.SendRequestAsync(Request.CreateSibling(SIPMethodsEnum.CANCEL, Request.Header.To), Dest))
            Transport.ExpireInvite(Request)
        End Sub
    End Class

    ''' <summary>An incoming call that has been accepted (100 Trying sent) and waits for Answer.</summary>
    Public Class SIPServerUserAgent
        Friend ReadOnly CallRequest As SIPRequest

        Friend Sub New(invite As SIPRequest)
            CallRequest = invite
        End Sub
    End Class

    ''' <summary>
    ''' A phone line on a transport: places and answers calls and owns their dialogs. Requests are
    ''' matched to its dialogs by Call-ID and tags, so a leg being transferred and a new call can
    ''' live side by side, and several agents can share one transport.
    ''' </summary>
    Public Class SIPUserAgent
        Private Const Allow As String = "INVITE, ACK, CANCEL, BYE, REFER, NOTIFY, OPTIONS"
        Private ReadOnly _transport As SIPTransport
        Private ReadOnly _outboundProxy As SIPEndPoint
        Private ReadOnly _isAsync As Boolean
        Private ReadOnly _dialogs As New List(Of SIPDialogue)
        Private _current As SIPDialogue
        Private _pendingCall As SIPClientUserAgent
        ''' <summary>Credentials of the last call placed, for challenged in-dialog requests.</summary>
        Private _user As String, _password As String

        Public Event ClientCallRinging As Action(Of ISIPClientUserAgent, SIPResponse)
        Public Event ClientCallAnswered As Action(Of ISIPClientUserAgent, SIPResponse)
        Public Event ClientCallFailed As Action(Of ISIPClientUserAgent, String, SIPResponse)
        ''' <summary>The far end's BYE ended a call.</summary>
        Public Event OnCallHungup As Action(Of SIPDialogue)
        Public Event OnIncomingCall As Action(Of SIPUserAgent, SIPRequest)
        ''' <summary>A received RFC 2833 event: its code (0-9, 10 *, 11 #, 12-15 A-D) and duration in RTP units.</summary>
        Public Event OnDtmfTone As Action(Of Byte, Integer)

        ''' <param name="outboundProxy">Where calls are sent; Nothing sends them to the destination's host.</param>
        ''' <param name="isAsync">Raise this agent's events on the thread pool instead of the receiving thread.</param>
        Public Sub New(transport As SIPTransport, outboundProxy As SIPEndPoint, isAsync As Boolean)
            _transport = transport
            _outboundProxy = outboundProxy
            _isAsync = isAsync
            SyncLock transport.Cores
                transport.Cores.Add(AddressOf TakeRequest)
            End SyncLock
        End Sub

        Private Sub Fire(raise As Action)
            If _isAsync Then Forget(Task.Run(raise)) Else raise()
        End Sub

        Private Function FindDialog(req As SIPRequest) As SIPDialogue
            SyncLock _dialogs
                Return _dialogs.FirstOrDefault(Function(d) d.Matches(req))
            End SyncLock
        End Function

        ''' <summary>
        ''' Takes what belongs to this agent: a new INVITE (only with an OnIncomingCall handler), and
        ''' INVITE, ACK, BYE and NOTIFY of its dialogs. NOTIFY is only observed (the transport's
        ''' handler answers it); everything not taken is left to that handler.
        ''' </summary>
        Private Function TakeRequest(req As SIPRequest) As Boolean
            If req.Method = SIPMethodsEnum.INVITE AndAlso req.Header.To.Tag Is Nothing Then
                If OnIncomingCallEvent Is Nothing Then Return False
                Fire(Sub() RaiseEvent OnIncomingCall(Me, req))
                Return True
            End If
            Dim d = FindDialog(req)
            If d Is Nothing Then Return False
            Select Case req.Method
                Case SIPMethodsEnum.INVITE
                    AnswerReinvite(d, req)
                Case SIPMethodsEnum.ACK
                    If IsSdp(req.Body) Then d.Media.SetRemoteDescription(req.Body)
                Case SIPMethodsEnum.BYE
                    Forget(_transport.SendResponseAsync(SIPResponse.GetResponse(req, SIPResponseStatusCodesEnum.Ok, Nothing)))
                    If EndDialog(d, False) AndAlso Not d.Transferring Then Fire(Sub() RaiseEvent OnCallHungup(d))
                Case SIPMethodsEnum.NOTIFY
                    d.NotifyObserver?.Invoke(req)
                Case Else
                    Return False
            End Select
            Return True
        End Function

        Private Shared Function IsSdp(body As String) As Boolean
            Return body IsNot Nothing AndAlso body.TrimStart().StartsWith("v=0")
        End Function

        Private Sub AddDialog(d As SIPDialogue)
            SyncLock _dialogs
                _dialogs.Add(d)
            End SyncLock
            d.Media.OnDtmf = Sub(tone, duration) Fire(Sub() RaiseEvent OnDtmfTone(tone, duration))
        End Sub

        ''' <summary>Removes the dialog and closes its media; with sendBye, sends BYE. False if already ended.</summary>
        Private Function EndDialog(d As SIPDialogue, sendBye As Boolean) As Boolean
            SyncLock _dialogs
                If Not _dialogs.Remove(d) Then Return False
                If _current Is d Then _current = Nothing
            End SyncLock
            d.Media.Close()
            If sendBye Then Forget(SendInDialogAsync(d, SIPMethodsEnum.BYE))
            Return True
        End Function

        Private Function SendInDialogAsync(d As SIPDialogue, method As SIPMethodsEnum, Optional fill As Action(Of SIPRequest) = Nothing) As Task(Of SIPResponse)
            Dim req = d.CreateRequest(method)
            Dim nextHop = d.NextHop()
            If method = SIPMethodsEnum.INVITE OrElse method = SIPMethodsEnum.REFER Then
                req.Header.Contacts.Add($"<{_transport.ContactFor(d.LocalURI.User, nextHop.Protocol, nextHop.EndPoint.Address)}>")
            End If
            fill?.Invoke(req)
            Return SendWithAuthAsync(_transport, req, nextHop, _user, _password, Nothing, Sub(r) d.CSeq = Math.Max(d.CSeq, r.Header.CSeq))
        End Function

        ''' <summary>The 2xx ACK: a new transaction through the route set, repeated for retransmitted 2xx.</summary>
        Private Sub SendAck(d As SIPDialogue, ok As SIPResponse)
            _transport.SendAck(ok, d.CreateRequest(SIPMethodsEnum.ACK, ok.Header.CSeq), d.NextHop())
        End Sub

        ''' <summary>
        ''' Places a call: INVITE with the session's offer (answering a digest challenge). Returns
        ''' True once answered (ACK sent, media started); False on failure, or on Hangup or the
        ''' ring timeout (seconds, 0 for none), which send CANCEL.
        ''' </summary>
        Public Async Function [Call](destination As String, username As String, password As String, mediaSession As VoIPMediaSession, ringTimeout As Integer) As Task(Of Boolean)
            _user = username
            _password = password
            Dim target = SIPURI.ParseSIPURI(destination)
            Dim dest = If(_outboundProxy, New SIPEndPoint(target))
            Dim localIp = _transport.LocalAddressFor(dest.Protocol, dest.EndPoint.Address)
            Dim invite As New SIPRequest(SIPMethodsEnum.INVITE, target)
            With invite.Header
                .From = New SIPFromHeader With {.URI = New SIPURI With {.User = username, .Host = target.Host}}
                .From.Tag = NewTag()
                .To = New SIPToHeader With {.URI = target}
                .CallId = NewId()
                .CSeq = 1
                .CSeqMethod = SIPMethodsEnum.INVITE
                .Contacts.Add($"<{_transport.ContactFor(username, dest.Protocol, dest.EndPoint.Address)}>")
                .SetValue("Allow", Allow)
                .ContentType = "application/sdp"
            End With
            invite.Body = mediaSession.CreateOffer(localIp)
            Dim uac As New SIPClientUserAgent With {.Transport = _transport, .Dest = dest, .Request = invite}
            _pendingCall = uac
            Dim onProvisional = Sub(r As SIPResponse)
                                    SyncLock uac
                                        uac.Ringing = uac.Request
                                    End SyncLock
                                    If uac.Cancelled Then
                                        uac.Cancel()
                                    ElseIf r.StatusCode > 100 Then
                                        Fire(Sub() RaiseEvent ClientCallRinging(uac, r))
                                    End If
                                End Sub
            Dim resp As SIPResponse = Nothing
            Dim failure As String = Nothing
            Using timer As New CancellationTokenSource()
                If ringTimeout > 0 Then timer.CancelAfter(ringTimeout * 1000)
                Using timer.Token.Register(AddressOf uac.Cancel)
                    Try
                        resp = Await SendWithAuthAsync(_transport, invite, dest, username, password, onProvisional, Sub(r) uac.Request = r)
                    Catch ex As Exception
                        failure = ex.Message   ' e.g. a refused TCP connection
                    End Try
                End Using
            End Using
            If _pendingCall Is uac Then _pendingCall = Nothing

            If resp IsNot Nothing AndAlso resp.StatusCode < 300 Then
                Dim d = SIPDialogue.ForClient(uac.Request, resp, dest.Protocol)
                d.Media = mediaSession
                SendAck(d, resp)
                SyncLock uac
                    If Not uac.Cancelled Then uac.Dialog = d
                End SyncLock
                If uac.Dialog Is Nothing Then
                    ' Hung up or timed out while the answer was on its way.
                    Forget(SendInDialogAsync(d, SIPMethodsEnum.BYE))
                    mediaSession.Close()
                    Return False
                End If
                mediaSession.SetRemoteDescription(resp.Body)
                AddDialog(d)
                _current = d
                Await mediaSession.StartAsync()
                Fire(Sub() RaiseEvent ClientCallAnswered(uac, resp))
                Return True
            End If
            mediaSession.Close()
            If Not uac.Cancelled Then
                Dim reason = If(resp IsNot Nothing, $"{resp.StatusCode} {resp.ReasonPhrase}", If(failure, "Timeout, no final response to the INVITE"))
                Fire(Sub() RaiseEvent ClientCallFailed(uac, reason, resp))
            End If
            Return False
        End Function

        ''' <summary>Takes an incoming call: sends 100 Trying. The caller rings (180) and answers or rejects it.</summary>
        Public Function AcceptCall(inviteRequest As SIPRequest) As SIPServerUserAgent
            Forget(_transport.SendResponseAsync(SIPResponse.GetResponse(inviteRequest, SIPResponseStatusCodesEnum.Trying, Nothing)))
            Return New SIPServerUserAgent(inviteRequest)
        End Function

        ''' <summary>
        ''' Answers with 200 OK and the SDP answer (retransmitted until the ACK), starts the media
        ''' and returns True once the ACK has come; False without it or without a common codec.
        ''' </summary>
        Public Async Function Answer(uas As SIPServerUserAgent, mediaSession As VoIPMediaSession) As Task(Of Boolean)
            Dim invite = uas.CallRequest
            Dim localIp = _transport.LocalAddressFor(invite.Channel.Protocol, invite.RemoteEndPoint.Address)
            Dim sdp = If(IsSdp(invite.Body), mediaSession.CreateAnswer(invite.Body, localIp), mediaSession.CreateOffer(localIp))
            If sdp Is Nothing Then
                Await _transport.SendResponseAsync(SIPResponse.GetResponse(invite, SIPResponseStatusCodesEnum.NotAcceptableHere, Nothing))
                mediaSession.Close()
                Return False
            End If
            Dim ok = SIPResponse.GetResponse(invite, SIPResponseStatusCodesEnum.Ok, Nothing)
            ok.Header.Contacts.Add($"<{_transport.ContactFor(invite.URI.User, invite.Channel.Protocol, invite.RemoteEndPoint.Address)}>")
            ok.Header.SetValue("Allow", Allow)
            ok.Header.ContentType = "application/sdp"
            ok.Body = sdp
            Dim d = SIPDialogue.ForServer(invite, ok)
            d.Media = mediaSession
            AddDialog(d)
            _current = d
            Await _transport.SendResponseAsync(ok)
            Dim ack = Await _transport.WaitForAckAsync(invite)
            If ack Is Nothing Then
                EndDialog(d, True)
                Return False
            End If
            SyncLock _dialogs
                If Not _dialogs.Contains(d) Then Return False
            End SyncLock
            Await mediaSession.StartAsync()
            Return True
        End Function

        ''' <summary>The far end's re-INVITE: 200 OK with our answer (or our offer when it sent none).</summary>
        Private Sub AnswerReinvite(d As SIPDialogue, req As SIPRequest)
            Dim localIp = _transport.LocalAddressFor(req.Channel.Protocol, req.RemoteEndPoint.Address)
            Dim sdp = If(IsSdp(req.Body), d.Media.CreateAnswer(req.Body, localIp), d.Media.CreateOffer(localIp))
            If sdp Is Nothing Then
                Forget(_transport.SendResponseAsync(SIPResponse.GetResponse(req, SIPResponseStatusCodesEnum.NotAcceptableHere, Nothing)))
                Return
            End If
            If req.Header.Contacts.Count > 0 Then d.RemoteTarget = SIPNameAddr.Parse(Of SIPNameAddr)(req.Header.Contacts(0)).URI
            Dim ok = SIPResponse.GetResponse(req, SIPResponseStatusCodesEnum.Ok, Nothing)
            ok.Header.Contacts.Add($"<{_transport.ContactFor(d.LocalURI.User, req.Channel.Protocol, req.RemoteEndPoint.Address)}>")
            ok.Header.ContentType = "application/sdp"
            ok.Body = sdp
            Forget(_transport.SendResponseAsync(ok))
        End Sub

        ''' <summary>CANCEL for a call still ringing, BYE for an answered one; closes its media.</summary>
        Public Sub Hangup()
            _pendingCall?.Cancel()
            Dim d = _current
            If d IsNot Nothing Then EndDialog(d, True)
        End Sub

        ''' <summary>
        ''' Blind transfer of the current call: REFER with Refer-To (Referred-By and the extra
        ''' "Name: value" headers when given), then waits for the NOTIFY whose sipfrag is final.
        ''' True when it says 2xx; False on a refused REFER, a failing sipfrag, timeout or
        ''' cancellation. The agent is free for a new call at once; the leg itself is ended with BYE
        ''' afterwards, unless the transfer failed, keepCallOnFailure is set and the agent has no
        ''' other call, in which case it becomes the current call again.
        ''' </summary>
        Public Async Function BlindTransfer(destination As SIPURI, timeout As TimeSpan, ct As CancellationToken,
                                            customHeaders As String(), referredBy As SIPURI, keepCallOnFailure As Boolean) As Task(Of Boolean)
            Dim d = _current
            If d Is Nothing Then Return False
            d.Transferring = True
            _current = Nothing
            Dim outcome As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            d.NotifyObserver = Sub(n)
                                   Dim frag = If(n.Body, "").Trim().Split({" "c}, 3)
                                   Dim code As Integer
                                   If frag.Length >= 2 AndAlso frag(0).StartsWith("SIP/") AndAlso Integer.TryParse(frag(1), code) AndAlso code >= 200 Then
                                       outcome.TrySetResult(code < 300)
                                   ElseIf If(n.Header.SubscriptionState, "").StartsWith("terminated", StringComparison.OrdinalIgnoreCase) Then
                                       outcome.TrySetResult(False)
                                   End If
                               End Sub
            Dim succeeded = False
            Try
                Dim resp = Await SendInDialogAsync(d, SIPMethodsEnum.REFER,
                    Sub(r)
                        r.Header.SetValue("Refer-To", $"<{destination}>")
                        If referredBy IsNot Nothing Then r.Header.SetValue("Referred-By", $"<{referredBy}>")
                        For Each line In If(customHeaders, Array.Empty(Of String)())
                            Dim colon = line.IndexOf(":"c)
                            If colon > 0 Then r.Header.Others.Add(New KeyValuePair(Of String, String)(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim()))
                        Next
                    End Sub)
                If resp IsNot Nothing AndAlso resp.StatusCode >= 200 AndAlso resp.StatusCode < 300 Then
                    Dim finished = Await Task.WhenAny(outcome.Task, Task.Delay(timeout, ct))
                    succeeded = finished Is outcome.Task AndAlso outcome.Task.Result
                End If
            Finally
                d.NotifyObserver = Nothing
                If Not succeeded AndAlso keepCallOnFailure AndAlso _current Is Nothing Then
                    d.Transferring = False
                    _current = d
                Else
                    EndDialog(d, True)
                End If
            End Try
            Return succeeded
        End Function

        ''' <summary>re-INVITE with a=sendonly.</summary>
        Public Function PutOnHold() As Task(Of Boolean)
            Return ReinviteAsync("sendonly")
        End Function

        ''' <summary>re-INVITE with a=sendrecv.</summary>
        Public Function TakeOffHold() As Task(Of Boolean)
            Return ReinviteAsync("sendrecv")
        End Function

        Private Async Function ReinviteAsync(direction As String) As Task(Of Boolean)
            Dim d = _current
            If d Is Nothing Then Return False
            d.Media.LocalDirection = direction
            Dim nextHop = d.NextHop()
            Dim resp = Await SendInDialogAsync(d, SIPMethodsEnum.INVITE,
                Sub(r)
                    r.Header.ContentType = "application/sdp"
                    r.Body = d.Media.CreateOffer(_transport.LocalAddressFor(nextHop.Protocol, nextHop.EndPoint.Address))
                End Sub)
            If resp Is Nothing OrElse resp.StatusCode >= 300 Then Return False
            SendAck(d, resp)
            If IsSdp(resp.Body) Then d.Media.SetRemoteDescription(resp.Body)
            Return True
        End Function

        ''' <summary>Sends one RFC 2833 event (code 0-15) on the current call.</summary>
        Public Function SendDtmf(tone As Byte) As Task
            Dim d = _current
            If d Is Nothing Then Throw New InvalidOperationException("No call to send DTMF on.")
            Return d.Media.SendDtmfAsync(tone)
        End Function
    End Class

End Namespace
