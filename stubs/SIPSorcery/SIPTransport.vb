' Stand-in for the SIPSorcery library (SIPSorcery.SIP): the UDP and TCP channels and the transport,
' with its client transactions (retransmission, matching responses, ACK of non-2xx finals) and
' server transactions (absorbing retransmitted requests, retransmitting INVITE finals until ACK).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace SIPSorcery.SIP

    Public Delegate Sub SIPTransportRequestDelegate(localSIPEndPoint As SIPEndPoint, remoteEndPoint As SIPEndPoint, sipRequest As SIPRequest)

    ''' <summary>A listening socket that the transport sends and receives SIP messages through.</summary>
    Public MustInherit Class SIPChannel
        Friend Transport As SIPTransport
        Friend ListenEndPoint As IPEndPoint
        Friend Closed As Boolean
        Friend MustOverride ReadOnly Property Protocol As SIPProtocolsEnum
        Friend MustOverride Sub Start()
        ''' <summary>Sends on the given TCP connection, or to the remote end point.</summary>
        Friend MustOverride Sub Send(remote As IPEndPoint, data As Byte(), connection As Object)
        Friend MustOverride Sub Close()
    End Class

    Public Class SIPUDPChannel
        Inherits SIPChannel
        Private ReadOnly _socket As UdpClient

        ''' <param name="reuseAddress">Lets the port be bound although another socket has it.</param>
        Public Sub New(endPoint As IPEndPoint, reuseAddress As Boolean)
            _socket = New UdpClient(endPoint.AddressFamily)
            _socket.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, reuseAddress)
            _socket.Client.Bind(endPoint)
            ListenEndPoint = CType(_socket.Client.LocalEndPoint, IPEndPoint)
        End Sub

        Friend Overrides ReadOnly Property Protocol As SIPProtocolsEnum
            Get
                Return SIPProtocolsEnum.udp
            End Get
        End Property

        Friend Overrides Sub Start()
            Forget(Task.Run(AddressOf ReceiveLoop))
        End Sub

        Private Async Function ReceiveLoop() As Task
            While Not Closed
                Dim result As UdpReceiveResult
                Try
                    result = Await _socket.ReceiveAsync()
                Catch
                    ' A closed socket ends the loop; an ICMP error (Windows) only skips a datagram.
                    Continue While
                End Try
                Transport.OnReceive(Me, Nothing, result.RemoteEndPoint, result.Buffer, result.Buffer.Length)
            End While
        End Function

        Friend Overrides Sub Send(remote As IPEndPoint, data As Byte(), connection As Object)
            _socket.Send(data, data.Length, remote)
        End Sub

        Friend Overrides Sub Close()
            Closed = True
            _socket.Close()
        End Sub
    End Class

    ''' <summary>
    ''' TCP: a listener for inbound connections and outbound connections made on demand. Every
    ''' connection is read (the PBX sends requests back on the connection the client opened), and
    ''' messages are framed by Content-Length. Connections are kept alive with CRLF pings.
    ''' </summary>
    Public Class SIPTCPChannel
        Inherits SIPChannel
        Private Const KeepAliveMs As Integer = 30000
        Private ReadOnly _listener As TcpListener
        Private ReadOnly _connections As New List(Of TcpClient)
        Private _keepAlive As Timer

        ''' <param name="reuseAddress">Lets the port be bound although another socket has it.</param>
        Public Sub New(endPoint As IPEndPoint, reuseAddress As Boolean)
            _listener = New TcpListener(endPoint)
            _listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, reuseAddress)
            _listener.Start()
            ListenEndPoint = CType(_listener.LocalEndpoint, IPEndPoint)
        End Sub

        Friend Overrides ReadOnly Property Protocol As SIPProtocolsEnum
            Get
                Return SIPProtocolsEnum.tcp
            End Get
        End Property

        Friend Overrides Sub Start()
            Forget(Task.Run(AddressOf AcceptLoop))
            _keepAlive = New Timer(AddressOf SendKeepAlives, Nothing, KeepAliveMs, KeepAliveMs)
        End Sub

        Private Async Function AcceptLoop() As Task
            While Not Closed
                Try
                    AddConnection(Await _listener.AcceptTcpClientAsync())
                Catch
                End Try
            End While
        End Function

        Private Sub AddConnection(client As TcpClient)
            SyncLock _connections
                _connections.Add(client)
            End SyncLock
            Forget(Task.Run(Function() ReadLoop(client)))
        End Sub

        Private Async Function ReadLoop(client As TcpClient) As Task
            Dim remote = CType(client.Client.RemoteEndPoint, IPEndPoint)
            Dim stream = client.GetStream()
            Dim buffer(65535) As Byte
            Dim pending(-1) As Byte
            Try
                While Not Closed
                    Dim n = Await stream.ReadAsync(buffer, 0, buffer.Length)
                    If n <= 0 Then Exit While
                    Dim joined(pending.Length + n - 1) As Byte
                    pending.CopyTo(joined, 0)
                    Array.Copy(buffer, 0, joined, pending.Length, n)
                    pending = joined
                    Do
                        ' CRLF keep-alives between messages are skipped.
                        Dim skip = 0
                        While skip < pending.Length AndAlso (pending(skip) = 13 OrElse pending(skip) = 10)
                            skip += 1
                        End While
                        If skip > 0 Then pending = pending.Skip(skip).ToArray()
                        Dim headEnd = SIPMessage.FindHeaderEnd(pending, pending.Length)
                        If headEnd < 0 Then Exit Do
                        Dim total = headEnd + 4 + Math.Max(0, SIPMessage.ContentLengthOf(pending, headEnd))
                        If pending.Length < total Then Exit Do
                        Transport.OnReceive(Me, client, remote, pending, total)
                        pending = pending.Skip(total).ToArray()
                    Loop
                End While
            Catch
            End Try
            SyncLock _connections
                _connections.Remove(client)
            End SyncLock
            client.Close()
        End Function

        Friend Overrides Sub Send(remote As IPEndPoint, data As Byte(), connection As Object)
            Dim client = TryCast(connection, TcpClient)
            If client Is Nothing Then
                SyncLock _connections
                    client = _connections.FirstOrDefault(Function(c) remote.Equals(c.Client.RemoteEndPoint))
                End SyncLock
            End If
            If client Is Nothing Then
                client = New TcpClient(remote.AddressFamily)
                client.Connect(remote)
                AddConnection(client)
            End If
            SyncLock client
                client.GetStream().Write(data, 0, data.Length)
            End SyncLock
        End Sub

        Private Sub SendKeepAlives(state As Object)
            Dim clients As TcpClient()
            SyncLock _connections
                clients = _connections.ToArray()
            End SyncLock
            For Each c In clients
                Try
                    Send(Nothing, {13, 10, 13, 10}, c)
                Catch
                End Try
            Next
        End Sub

        Friend Overrides Sub Close()
            Closed = True
            _keepAlive?.Dispose()
            _listener.Stop()
            SyncLock _connections
                For Each c In _connections
                    ' Reset rather than close, so no TIME_WAIT keeps the port from a new channel.
                    c.Client.LingerState = New LingerOption(True, 0)
                    c.Close()
                Next
                _connections.Clear()
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' Sends and receives SIP over its channels. Each received request goes first to the user
    ''' agents (in creation order, until one takes it) and then to SIPTransportRequestReceived.
    ''' </summary>
    Public Class SIPTransport
        Friend Const T1 As Integer = 500
        Friend Const T2 As Integer = 4000
        Friend Const TimerB As Integer = 64 * T1

        Public Event SIPTransportRequestReceived As SIPTransportRequestDelegate

        Private ReadOnly _channels As New List(Of SIPChannel)
        ''' <summary>The user agents' request handlers; each returns True when the request is its own.</summary>
        Friend ReadOnly Cores As New List(Of Func(Of SIPRequest, Boolean))
        Private ReadOnly _clientTx As New Dictionary(Of String, ClientTx)
        Private ReadOnly _serverTx As New Dictionary(Of String, ServerTx)
        Private _shutdown As Boolean

        Private Class ClientTx
            Friend Request As SIPRequest
            Friend Channel As SIPChannel
            Friend Dest As IPEndPoint
            Friend Data As Byte()
            Friend OnProvisional As Action(Of SIPResponse)
            Friend Provisional As Boolean
            Friend Deadline As DateTime = DateTime.UtcNow.AddMilliseconds(TimerB)
            Friend ReadOnly Final As New TaskCompletionSource(Of SIPResponse)(TaskCreationOptions.RunContinuationsAsynchronously)
            ''' <summary>The ACK repeated for each retransmitted final response.</summary>
            Friend Ack As Byte(), AckDest As IPEndPoint, AckChannel As SIPChannel
        End Class

        Private Class ServerTx
            Friend Request As SIPRequest
            Friend Created As DateTime = DateTime.UtcNow
            Friend FinalAt As DateTime = DateTime.MaxValue
            Friend FinalCode As Integer
            Friend LastResponse As Byte()
            Friend ReadOnly AckReceived As New TaskCompletionSource(Of SIPRequest)(TaskCreationOptions.RunContinuationsAsynchronously)
        End Class

        Public Sub AddSIPChannel(channel As SIPChannel)
            channel.Transport = Me
            SyncLock _channels
                _channels.Add(channel)
            End SyncLock
            channel.Start()
        End Sub

        Public Sub Shutdown()
            _shutdown = True
            SyncLock _channels
                For Each c In _channels
                    c.Close()
                Next
                _channels.Clear()
            End SyncLock
            SyncLock _clientTx
                For Each tx In _clientTx.Values
                    tx.Final.TrySetResult(Nothing)
                Next
                _clientTx.Clear()
            End SyncLock
            SyncLock _serverTx
                For Each tx In _serverTx.Values
                    tx.AckReceived.TrySetResult(Nothing)
                Next
                _serverTx.Clear()
            End SyncLock
        End Sub

        Friend Function ChannelFor(protocol As SIPProtocolsEnum) As SIPChannel
            SyncLock _channels
                Dim ch = If(_channels.FirstOrDefault(Function(c) c.Protocol = protocol), _channels.FirstOrDefault())
                If ch Is Nothing Then Throw New InvalidOperationException("The SIP transport has no channel.")
                Return ch
            End SyncLock
        End Function

        ''' <summary>
        ''' The channel's own address, or for a channel bound to all interfaces the local address
        ''' that routes to the remote one (found by connecting a UDP socket, which sends nothing).
        ''' </summary>
        Friend Function LocalAddressFor(protocol As SIPProtocolsEnum, remote As IPAddress) As IPAddress
            Dim bound = ChannelFor(protocol).ListenEndPoint.Address
            If Not bound.Equals(IPAddress.Any) Then Return bound
            Using probe As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                probe.Connect(remote, 9)
                Return CType(probe.LocalEndPoint, IPEndPoint).Address
            End Using
        End Function

        ''' <summary>sip:user@local-address:port for requests and responses towards remote.</summary>
        Friend Function ContactFor(user As String, protocol As SIPProtocolsEnum, remote As IPAddress) As SIPURI
            Dim ch = ChannelFor(protocol)
            Dim uri As New SIPURI With {.User = user, .Host = LocalAddressFor(protocol, remote).ToString(), .Port = ch.ListenEndPoint.Port}
            uri.Protocol = ch.Protocol
            Return uri
        End Function

        ''' <summary>
        ''' Sends a request in a new client transaction (a top Via with a new branch is added when the
        ''' request has none) and returns its final response, or Nothing on timeout. Over UDP the
        ''' request is retransmitted from T1, doubling, until a response (INVITE: any response).
        ''' An ACK is only sent.
        ''' </summary>
        Friend Function SendRequestAsync(req As SIPRequest, dest As SIPEndPoint, Optional onProvisional As Action(Of SIPResponse) = Nothing) As Task(Of SIPResponse)
            If _shutdown Then Return Task.FromResult(Of SIPResponse)(Nothing)
            Dim ch = ChannelFor(dest.Protocol)
            If req.Header.Vias.Count = 0 Then
                req.Header.Vias.Add($"SIP/2.0/{ch.Protocol.ToString().ToUpperInvariant()} {LocalAddressFor(ch.Protocol, dest.EndPoint.Address)}:{ch.ListenEndPoint.Port};rport;branch=z9hG4bK{NewId()}")
            End If
            Dim data = req.ToBytes()
            If req.Method = SIPMethodsEnum.ACK Then
                ch.Send(dest.EndPoint, data, Nothing)
                Return Task.FromResult(Of SIPResponse)(Nothing)
            End If
            Dim tx As New ClientTx With {.Request = req, .Channel = ch, .Dest = dest.EndPoint, .Data = data, .OnProvisional = onProvisional}
            Dim key = req.TransactionKey(req.Method)
            SyncLock _clientTx
                _clientTx(key) = tx
            End SyncLock
            Try
                ch.Send(dest.EndPoint, data, Nothing)
            Catch
                SyncLock _clientTx
                    _clientTx.Remove(key)
                End SyncLock
                Throw
            End Try
            Forget(RunClientTx(tx, key))
            Return tx.Final.Task
        End Function

        Private Async Function RunClientTx(tx As ClientTx, key As String) As Task
            Dim isInvite = tx.Request.Method = SIPMethodsEnum.INVITE
            Dim reliable = tx.Channel.Protocol = SIPProtocolsEnum.tcp
            Dim interval = T1
            Dim nextSend = DateTime.UtcNow.AddMilliseconds(interval)
            While Not tx.Final.Task.IsCompleted
                Await Task.WhenAny(tx.Final.Task, Task.Delay(T1 \ 2))
                If tx.Final.Task.IsCompleted Then Exit While
                Dim now = DateTime.UtcNow
                If now >= tx.Deadline Then
                    tx.Final.TrySetResult(Nothing)
                ElseIf Not reliable AndAlso Not (isInvite AndAlso tx.Provisional) AndAlso now >= nextSend Then
                    Try
                        tx.Channel.Send(tx.Dest, tx.Data, Nothing)
                    Catch
                    End Try
                    interval = If(isInvite, interval * 2, Math.Min(interval * 2, T2))
                    nextSend = now.AddMilliseconds(interval)
                End If
            End While
            ' Kept a while so that retransmitted final responses are absorbed (and ACKed again).
            Await Task.Delay(If(isInvite, TimerB, T2 * 2))
            SyncLock _clientTx
                If _clientTx.ContainsKey(key) AndAlso _clientTx(key) Is tx Then _clientTx.Remove(key)
            End SyncLock
        End Function

        Private Function FindClientTx(key As String) As ClientTx
            SyncLock _clientTx
                Dim tx As ClientTx = Nothing
                Return If(_clientTx.TryGetValue(key, tx), tx, Nothing)
            End SyncLock
        End Function

        ''' <summary>A ringing INVITE that was cancelled times out if no final response follows.</summary>
        Friend Sub ExpireInvite(invite As SIPRequest)
            Dim tx = FindClientTx(invite.TransactionKey(SIPMethodsEnum.INVITE))
            If tx IsNot Nothing Then tx.Deadline = DateTime.UtcNow.AddMilliseconds(TimerB)
        End Sub

        ''' <summary>Sends the ACK for a 2xx and repeats it for each retransmission of that 2xx.</summary>
        Friend Sub SendAck(okResponse As SIPResponse, ack As SIPRequest, dest As SIPEndPoint)
            SendRequestAsync(ack, dest)
            Dim tx = FindClientTx(okResponse.TransactionKey(SIPMethodsEnum.INVITE))
            If tx IsNot Nothing Then
                tx.AckChannel = ChannelFor(dest.Protocol)
                tx.AckDest = dest.EndPoint
                tx.Ack = ack.ToBytes()
            End If
        End Sub

        Friend Sub OnReceive(ch As SIPChannel, connection As Object, remote As IPEndPoint, data As Byte(), count As Integer)
            Try
                Dim msg = SIPMessage.Parse(data, count)
                If msg Is Nothing OrElse msg.Header.Vias.Count = 0 OrElse msg.Header.From Is Nothing OrElse msg.Header.To Is Nothing Then Return
                msg.Channel = ch
                msg.Connection = connection
                msg.RemoteEndPoint = remote
                If TypeOf msg Is SIPResponse Then
                    OnResponse(CType(msg, SIPResponse))
                Else
                    OnRequest(CType(msg, SIPRequest))
                End If
            Catch
                ' A malformed message, or a failing handler, costs only that message.
            End Try
        End Sub

        Private Sub OnResponse(resp As SIPResponse)
            Dim tx = FindClientTx(resp.TransactionKey(resp.Header.CSeqMethod))
            If tx Is Nothing Then Return
            If resp.StatusCode < 200 Then
                tx.Provisional = True
                If tx.Request.Method = SIPMethodsEnum.INVITE AndAlso Not tx.Final.Task.IsCompleted Then
                    tx.Deadline = DateTime.MaxValue
                    tx.OnProvisional?.Invoke(resp)
                End If
                Return
            End If
            If tx.Final.Task.IsCompleted Then
                If tx.Ack IsNot Nothing Then tx.AckChannel.Send(tx.AckDest, tx.Ack, Nothing)
                Return
            End If
            If tx.Request.Method = SIPMethodsEnum.INVITE AndAlso resp.StatusCode >= 300 Then
                ' The ACK of a non-2xx final belongs to the transaction (hop by hop, same branch).
                tx.Ack = tx.Request.CreateSibling(SIPMethodsEnum.ACK, resp.Header.To).ToBytes()
                tx.AckChannel = tx.Channel
                tx.AckDest = tx.Dest
                tx.Channel.Send(tx.Dest, tx.Ack, Nothing)
            End If
            tx.Final.TrySetResult(resp)
        End Sub

        Private Sub OnRequest(req As SIPRequest)
            Dim key = req.TransactionKey(If(req.Method = SIPMethodsEnum.ACK, SIPMethodsEnum.INVITE, req.Method))
            SyncLock _serverTx
                Dim now = DateTime.UtcNow
                For Each old In _serverTx.Where(Function(t) (now - t.Value.FinalAt).TotalMilliseconds > TimerB OrElse (now - t.Value.Created).TotalHours > 1).ToList()
                    _serverTx.Remove(old.Key)
                Next
                Dim tx As ServerTx = Nothing
                If req.Method = SIPMethodsEnum.ACK Then
                    If _serverTx.TryGetValue(key, tx) AndAlso tx.FinalCode >= 300 Then
                        tx.AckReceived.TrySetResult(req)   ' ACK of a non-2xx final: absorbed
                        Return
                    End If
                    tx = _serverTx.Values.FirstOrDefault(Function(t) t.Request.Method = SIPMethodsEnum.INVITE AndAlso t.FinalCode >= 200 AndAlso
                        t.Request.Header.CallId = req.Header.CallId AndAlso t.Request.Header.CSeq = req.Header.CSeq)
                    tx?.AckReceived.TrySetResult(req)
                ElseIf _serverTx.TryGetValue(key, tx) Then
                    ' A retransmission: repeat the last response, if any, and go no further.
                    If tx.LastResponse IsNot Nothing Then req.Channel.Send(req.RemoteEndPoint, tx.LastResponse, req.Connection)
                    Return
                Else
                    _serverTx(key) = New ServerTx With {.Request = req}
                End If
            End SyncLock
            Dim handlers As Func(Of SIPRequest, Boolean)()
            SyncLock Cores
                handlers = Cores.ToArray()
            End SyncLock
            For Each core In handlers
                Try
                    If core(req) Then Exit For
                Catch
                End Try
            Next
            RaiseEvent SIPTransportRequestReceived(New SIPEndPoint(req.Channel.Protocol, req.Channel.ListenEndPoint),
                New SIPEndPoint(req.Channel.Protocol, req.RemoteEndPoint), req)
        End Sub

        ''' <summary>
        ''' Sends a response back where its request came from. A final response to an INVITE is
        ''' retransmitted over UDP (T1, doubling to T2) until the ACK comes, for at most 64*T1.
        ''' </summary>
        Public Function SendResponseAsync(response As SIPResponse) As Task
            Try
                If response.Channel Is Nothing OrElse response.RemoteEndPoint Is Nothing Then Throw New InvalidOperationException("The response has no request to answer.")
                Dim data = response.ToBytes()
                Dim tx As ServerTx = Nothing
                SyncLock _serverTx
                    ' Recorded before sending, so that a quick ACK finds the final response.
                    If _serverTx.TryGetValue(response.TransactionKey(response.Header.CSeqMethod), tx) Then
                        tx.LastResponse = data
                        If response.StatusCode >= 200 AndAlso tx.FinalCode = 0 Then
                            tx.FinalCode = response.StatusCode
                            tx.FinalAt = DateTime.UtcNow
                        End If
                    End If
                End SyncLock
                response.Channel.Send(response.RemoteEndPoint, data, response.Connection)
                If tx IsNot Nothing AndAlso response.StatusCode >= 200 AndAlso response.Header.CSeqMethod = SIPMethodsEnum.INVITE Then
                    Forget(RetransmitUntilAck(tx, response, data))
                End If
                Return Task.CompletedTask
            Catch ex As Exception
                Return Task.FromException(ex)
            End Try
        End Function

        Private Async Function RetransmitUntilAck(tx As ServerTx, response As SIPResponse, data As Byte()) As Task
            Dim reliable = response.Channel.Protocol = SIPProtocolsEnum.tcp
            Dim interval = T1
            Dim deadline = DateTime.UtcNow.AddMilliseconds(TimerB)
            While DateTime.UtcNow < deadline AndAlso Not _shutdown
                Await Task.WhenAny(tx.AckReceived.Task, Task.Delay(If(reliable, TimerB, interval)))
                If tx.AckReceived.Task.IsCompleted OrElse tx.LastResponse IsNot data Then Return
                If Not reliable AndAlso DateTime.UtcNow < deadline Then
                    Try
                        response.Channel.Send(response.RemoteEndPoint, data, response.Connection)
                    Catch
                    End Try
                End If
                interval = Math.Min(interval * 2, T2)
            End While
            tx.AckReceived.TrySetResult(Nothing)
        End Function

        ''' <summary>The ACK of the final response sent to this INVITE, or Nothing after 64*T1.</summary>
        Friend Function WaitForAckAsync(invite As SIPRequest) As Task(Of SIPRequest)
            SyncLock _serverTx
                Dim tx As ServerTx = Nothing
                If _serverTx.TryGetValue(invite.TransactionKey(SIPMethodsEnum.INVITE), tx) Then Return tx.AckReceived.Task
            End SyncLock
            Return Task.FromResult(Of SIPRequest)(Nothing)
        End Function
    End Class

End Namespace
