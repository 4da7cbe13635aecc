' Stand-in for the SIPSorcery library (SIPSorcery.SIP): SIP URIs, end points, headers, requests and
' responses, with the parser and the serializer the stack uses.
Imports System.Net
Imports System.Text

Namespace SIPSorcery.SIP

    ''' <summary>
    ''' This stub has only udp and tcp, while SIPSorcery's enum also names tls and websocket
    ''' transports, so nothing here can choose those.
    ''' </summary>
    Public Enum SIPProtocolsEnum
        udp = 1
        tcp = 2
    End Enum

    Public Enum SIPMethodsEnum
        UNKNOWN = 0
        REGISTER
        INVITE
        ACK
        BYE
        CANCEL
        OPTIONS
        REFER
        NOTIFY
        SUBSCRIBE
        INFO
        MESSAGE
        PRACK
        UPDATE
    End Enum

    ''' <summary>
    ''' This stub names only seven status codes, while SIPSorcery's enum covers the full range of
    ''' SIP responses.
    ''' </summary>
    Public Enum SIPResponseStatusCodesEnum
        Trying = 100
        Ringing = 180
        Ok = 200
        Accepted = 202
        BusyHere = 486
        RequestTerminated = 487
        NotAcceptableHere = 488
    End Enum

    Friend Module SIPIds
        Friend Function NewId() As String
            Return Guid.NewGuid().ToString("N")
        End Function

        Friend Function NewTag() As String
            Return NewId().Substring(0, 10)
        End Function

        ''' <summary>Parses ";a=b;c" into a dictionary (a flag gets Nothing as its value).</summary>
        Friend Sub ParseParams(text As String, into As Dictionary(Of String, String))
            For Each part In text.Split(";"c)
                Dim p = part.Trim()
                If p.Length = 0 Then Continue For
                Dim eq = p.IndexOf("="c)
                If eq < 0 Then into(p) = Nothing Else into(p.Substring(0, eq).Trim()) = p.Substring(eq + 1).Trim()
            Next
        End Sub

        Friend Function FormatParams(params As Dictionary(Of String, String)) As String
            Dim sb As New StringBuilder()
            For Each p In params
                sb.Append(";"c).Append(p.Key)
                If p.Value IsNot Nothing Then sb.Append("="c).Append(p.Value)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Does nothing with a task that is not awaited, except observe its failure.</summary>
        Friend Sub Forget(t As Task)
            t?.ContinueWith(Function(x) x.Exception, TaskContinuationOptions.OnlyOnFaulted)
        End Sub
    End Module

    ''' <summary>sip:user@host:port;params</summary>
    Public Class SIPURI
        Friend Scheme As String = "sip"
        Public Property User As String
        Public Property Host As String
        ''' <summary>0 when the URI names no port.</summary>
        Friend Port As Integer
        Friend ReadOnly Parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The transport parameter: tcp puts ;transport=tcp in the URI, udp removes it.</summary>
        Public Property Protocol As SIPProtocolsEnum
            Get
                Dim t As String = Nothing
                If Parameters.TryGetValue("transport", t) AndAlso String.Equals(t, "tcp", StringComparison.OrdinalIgnoreCase) Then
                    Return SIPProtocolsEnum.tcp
                End If
                Return SIPProtocolsEnum.udp
            End Get
            Set(value As SIPProtocolsEnum)
                If value = SIPProtocolsEnum.tcp Then Parameters("transport") = "tcp" Else Parameters.Remove("transport")
            End Set
        End Property

        Public Shared Function ParseSIPURI(text As String) As SIPURI
            Dim s = text.Trim()
            If s.StartsWith("<") AndAlso s.EndsWith(">") Then s = s.Substring(1, s.Length - 2)
            Dim colon = s.IndexOf(":"c)
            If colon <= 0 Then Throw New FormatException("Not a SIP URI: " & text)
            Dim uri As New SIPURI With {.Scheme = s.Substring(0, colon).ToLowerInvariant()}
            s = s.Substring(colon + 1)
            Dim question = s.IndexOf("?"c)
            ' This stub discards everything after the question mark, while SIPSorcery's SIPURI
            ' keeps URI headers in its Headers collection.
            If question >= 0 Then s = s.Substring(0, question)
            Dim at = s.IndexOf("@"c)
            If at >= 0 Then
                uri.User = s.Substring(0, at).Split(":"c)(0)
                s = s.Substring(at + 1)
            End If
            Dim semi = s.IndexOf(";"c)
            Dim hostPort = If(semi < 0, s, s.Substring(0, semi))
            If semi >= 0 Then ParseParams(s.Substring(semi + 1), uri.Parameters)
            Dim portColon = hostPort.LastIndexOf(":"c)
            If portColon > 0 AndAlso Not hostPort.EndsWith("]") Then
                uri.Port = Integer.Parse(hostPort.Substring(portColon + 1))
                hostPort = hostPort.Substring(0, portColon)
            End If
            uri.Host = hostPort
            Return uri
        End Function

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder(Scheme & ":")
            If Not String.IsNullOrEmpty(User) Then sb.Append(User).Append("@"c)
            sb.Append(Host)
            If Port > 0 Then sb.Append(":"c).Append(Port)
            sb.Append(FormatParams(Parameters))
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>Where SIP messages go: protocol, address and port.</summary>
    Public Class SIPEndPoint
        Friend Protocol As SIPProtocolsEnum
        Friend EndPoint As IPEndPoint

        ''' <summary>The URI's host (resolved), port (5060 when absent) and transport.</summary>
        Public Sub New(uri As SIPURI)
            Me.New(uri.Protocol, New IPEndPoint(Resolve(uri.Host), If(uri.Port > 0, uri.Port, 5060)))
        End Sub

        Friend Sub New(protocol As SIPProtocolsEnum, endPoint As IPEndPoint)
            Me.Protocol = protocol
            Me.EndPoint = endPoint
        End Sub

        Friend Shared Function Resolve(host As String) As IPAddress
            Dim ip As IPAddress = Nothing
            If IPAddress.TryParse(host.Trim("["c, "]"c), ip) Then Return ip
            Return Dns.GetHostAddresses(host).First(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork)
        End Function

        Public Overrides Function ToString() As String
            Return $"{Protocol}:{EndPoint}"
        End Function
    End Class

    ''' <summary>A name-addr header value such as "Name" &lt;sip:u@h&gt;;tag=x (From, To, Contact).</summary>
    Public Class SIPNameAddr
        Friend Name As String
        Friend URI As SIPURI
        Friend ReadOnly Params As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Property Tag As String
            Get
                Dim t As String = Nothing
                Return If(Params.TryGetValue("tag", t), t, Nothing)
            End Get
            Set(value As String)
                If value Is Nothing Then Params.Remove("tag") Else Params("tag") = value
            End Set
        End Property

        Friend Shared Function Parse(Of T As {SIPNameAddr, New})(text As String) As T
            Dim na As New T()
            Dim s = text.Trim()
            Dim rest As String
            Dim lt = s.IndexOf("<"c)
            If lt >= 0 Then
                Dim gt = s.IndexOf(">"c, lt)
                na.Name = s.Substring(0, lt).Trim().Trim(""""c)
                na.URI = SIPURI.ParseSIPURI(s.Substring(lt + 1, gt - lt - 1))
                rest = s.Substring(gt + 1)
            Else
                Dim semi = s.IndexOf(";"c)
                na.URI = SIPURI.ParseSIPURI(If(semi < 0, s, s.Substring(0, semi)))
                rest = If(semi < 0, "", s.Substring(semi))
            End If
            ParseParams(rest, na.Params)
            Return na
        End Function

        Public Overrides Function ToString() As String
            Return If(String.IsNullOrEmpty(Name), "", """" & Name & """ ") & "<" & URI.ToString() & ">" & FormatParams(Params)
        End Function
    End Class

    Public Class SIPFromHeader
        Inherits SIPNameAddr
        Public ReadOnly Property FromURI As SIPURI
            Get
                Return URI
            End Get
        End Property
    End Class

    Public Class SIPToHeader
        Inherits SIPNameAddr
    End Class

    Public Class SIPHeader
        Friend ReadOnly Vias As New List(Of String)
        Friend ReadOnly Routes As New List(Of String)
        Friend ReadOnly RecordRoutes As New List(Of String)
        Friend ReadOnly Contacts As New List(Of String)
        Public Property From As SIPFromHeader
        Friend [To] As SIPToHeader
        Public CallId As String
        Friend CSeq As Integer
        Friend CSeqMethod As SIPMethodsEnum
        ''' <summary>-1 leaves the header out (responses).</summary>
        Friend MaxForwards As Integer = 70
        Friend ContentType As String
        ''' <summary>Every other header, in order.</summary>
        Friend ReadOnly Others As New List(Of KeyValuePair(Of String, String))

        Public ReadOnly Property [Event] As String
            Get
                Return GetValue("Event")
            End Get
        End Property

        Public ReadOnly Property SubscriptionState As String
            Get
                Return GetValue("Subscription-State")
            End Get
        End Property

        Friend Function GetValue(name As String) As String
            For Each h In Others
                If String.Equals(h.Key, name, StringComparison.OrdinalIgnoreCase) Then Return h.Value
            Next
            Return Nothing
        End Function

        Friend Sub SetValue(name As String, value As String)
            Others.RemoveAll(Function(h) String.Equals(h.Key, name, StringComparison.OrdinalIgnoreCase))
            If value IsNot Nothing Then Others.Add(New KeyValuePair(Of String, String)(name, value))
        End Sub

        Private Shared ReadOnly CompactNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"v", "Via"}, {"f", "From"}, {"t", "To"}, {"i", "Call-ID"}, {"m", "Contact"}, {"l", "Content-Length"},
            {"c", "Content-Type"}, {"o", "Event"}, {"r", "Refer-To"}, {"b", "Referred-By"}, {"k", "Supported"}}

        ''' <summary>Splits a comma-separated header value, leaving commas inside quotes and &lt;&gt; alone.</summary>
        Private Shared Function SplitList(value As String) As IEnumerable(Of String)
            Dim items As New List(Of String)
            Dim depth = 0, quoted = False, start = 0
            For i = 0 To value.Length - 1
                Select Case value(i)
                    Case """"c : quoted = Not quoted
                    Case "<"c : If Not quoted Then depth += 1
                    Case ">"c : If Not quoted Then depth -= 1
                    Case ","c
                        If Not quoted AndAlso depth = 0 Then
                            items.Add(value.Substring(start, i - start).Trim())
                            start = i + 1
                        End If
                End Select
            Next
            items.Add(value.Substring(start).Trim())
            Return items.Where(Function(x) x.Length > 0)
        End Function

        Friend Sub Add(rawName As String, value As String)
            Dim name As String = Nothing
            If Not CompactNames.TryGetValue(rawName, name) Then name = rawName
            Select Case name.ToLowerInvariant()
                Case "via" : Vias.AddRange(SplitList(value))
                Case "route" : Routes.AddRange(SplitList(value))
                Case "record-route" : RecordRoutes.AddRange(SplitList(value))
                Case "contact" : Contacts.AddRange(SplitList(value))
                Case "from" : From = SIPNameAddr.Parse(Of SIPFromHeader)(value)
                Case "to" : [To] = SIPNameAddr.Parse(Of SIPToHeader)(value)
                Case "call-id" : CallId = value
                Case "cseq"
                    Dim parts = value.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    CSeq = Integer.Parse(parts(0))
                    CSeqMethod = SIPRequest.ParseMethod(parts(1))
                Case "max-forwards" : MaxForwards = Integer.Parse(value)
                Case "content-type" : ContentType = value
                Case "content-length"
                Case Else : Others.Add(New KeyValuePair(Of String, String)(name, value))
            End Select
        End Sub

        Friend Sub Write(sb As StringBuilder, body As Byte())
            For Each v In Vias : sb.Append("Via: ").Append(v).Append(vbCrLf) : Next
            For Each r In Routes : sb.Append("Route: ").Append(r).Append(vbCrLf) : Next
            For Each r In RecordRoutes : sb.Append("Record-Route: ").Append(r).Append(vbCrLf) : Next
            If MaxForwards >= 0 Then sb.Append("Max-Forwards: ").Append(MaxForwards).Append(vbCrLf)
            sb.Append("From: ").Append(From).Append(vbCrLf)
            sb.Append("To: ").Append([To]).Append(vbCrLf)
            sb.Append("Call-ID: ").Append(CallId).Append(vbCrLf)
            sb.Append("CSeq: ").Append(CSeq).Append(" "c).Append(CSeqMethod.ToString()).Append(vbCrLf)
            For Each c In Contacts : sb.Append("Contact: ").Append(c).Append(vbCrLf) : Next
            For Each h In Others : sb.Append(h.Key).Append(": ").Append(h.Value).Append(vbCrLf) : Next
            If Not String.IsNullOrEmpty(ContentType) Then sb.Append("Content-Type: ").Append(ContentType).Append(vbCrLf)
            sb.Append("Content-Length: ").Append(body.Length).Append(vbCrLf).Append(vbCrLf)
        End Sub
    End Class

    ''' <summary>What requests and responses share: the headers, the body and where it came from.</summary>
    Public MustInherit Class SIPMessage
        Public Property Header As New SIPHeader()
        Public Property Body As String
        ''' <summary>The channel, TCP connection and address a received message came from.</summary>
        Friend Channel As SIPChannel
        Friend Connection As Object
        Friend RemoteEndPoint As IPEndPoint

        Friend MustOverride Function FirstLine() As String

        Friend Function ToBytes() As Byte()
            Dim body = Encoding.UTF8.GetBytes(If(Me.Body, ""))
            Dim sb As New StringBuilder(FirstLine() & vbCrLf)
            Header.Write(sb, body)
            Dim head = Encoding.UTF8.GetBytes(sb.ToString())
            Dim all(head.Length + body.Length - 1) As Byte
            head.CopyTo(all, 0)
            body.CopyTo(all, head.Length)
            Return all
        End Function

        Public Overrides Function ToString() As String
            Return Encoding.UTF8.GetString(ToBytes())
        End Function

        ''' <summary>The index of the blank line that ends the headers, or -1.</summary>
        Friend Shared Function FindHeaderEnd(data As Byte(), count As Integer) As Integer
            For i = 0 To count - 4
                If data(i) = 13 AndAlso data(i + 1) = 10 AndAlso data(i + 2) = 13 AndAlso data(i + 3) = 10 Then Return i
            Next
            Return -1
        End Function

        ''' <summary>The Content-Length of a header block (-1 when absent).</summary>
        Friend Shared Function ContentLengthOf(data As Byte(), headerEnd As Integer) As Integer
            Dim m = RegularExpressions.Regex.Match(Encoding.UTF8.GetString(data, 0, headerEnd),
                "^(content-length|l)[ \t]*:[ \t]*(\d+)", RegularExpressions.RegexOptions.IgnoreCase Or RegularExpressions.RegexOptions.Multiline)
            Return If(m.Success, Integer.Parse(m.Groups(2).Value), -1)
        End Function

        ''' <summary>Parses one message; Nothing when it is not SIP.</summary>
        Friend Shared Function Parse(data As Byte(), count As Integer) As SIPMessage
            Dim headEnd = FindHeaderEnd(data, count)
            If headEnd < 0 Then Return Nothing
            Dim lines As New List(Of String)
            For Each raw In Encoding.UTF8.GetString(data, 0, headEnd).Split(ControlChars.Lf)
                Dim line = raw.TrimEnd(ControlChars.Cr)
                If lines.Count > 1 AndAlso line.Length > 0 AndAlso (line(0) = " "c OrElse line(0) = ControlChars.Tab) Then
                    lines(lines.Count - 1) &= " " & line.Trim()
                Else
                    lines.Add(line)
                End If
            Next
            Dim first = lines(0).Split({" "c}, 3)
            If first.Length < 3 Then Return Nothing
            Dim msg As SIPMessage
            If first(0) = "SIP/2.0" Then
                msg = New SIPResponse With {.StatusCode = Integer.Parse(first(1)), .ReasonPhrase = first(2)}
            ElseIf first(2) = "SIP/2.0" Then
                msg = New SIPRequest(SIPRequest.ParseMethod(first(0)), SIPURI.ParseSIPURI(first(1)))
            Else
                Return Nothing
            End If
            msg.Header.MaxForwards = -1
            For Each line In lines.Skip(1)
                Dim colon = line.IndexOf(":"c)
                If colon > 0 Then msg.Header.Add(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim())
            Next
            Dim bodyStart = headEnd + 4
            Dim declared = ContentLengthOf(data, headEnd)
            Dim length = If(declared < 0, count - bodyStart, Math.Min(declared, count - bodyStart))
            msg.Body = If(length > 0, Encoding.UTF8.GetString(data, bodyStart, length), Nothing)
            Return msg
        End Function

        ''' <summary>A parameter of a Via header value, such as branch.</summary>
        Friend Shared Function ViaParam(via As String, name As String) As String
            Dim params As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim semi = via.IndexOf(";"c)
            If semi >= 0 Then ParseParams(via.Substring(semi + 1), params)
            Dim value As String = Nothing
            Return If(params.TryGetValue(name, value), value, Nothing)
        End Function

        ''' <summary>The key of the transaction a message belongs to: top Via branch and method.</summary>
        Friend Function TransactionKey(method As SIPMethodsEnum) As String
            Return ViaParam(Header.Vias(0), "branch") & " " & method.ToString()
        End Function
    End Class

    Public Class SIPRequest
        Inherits SIPMessage
        Public Property Method As SIPMethodsEnum
        Friend URI As SIPURI
        Private _responseTag As String

        Friend Sub New(method As SIPMethodsEnum, uri As SIPURI)
            Me.Method = method
            Me.URI = uri
        End Sub

        ''' <summary>The To tag of every response to this request object, made once.</summary>
        Friend ReadOnly Property ResponseTag As String
            Get
                If _responseTag Is Nothing Then _responseTag = NewTag()
                Return _responseTag
            End Get
        End Property

        Friend Shared Function ParseMethod(text As String) As SIPMethodsEnum
            Dim m As SIPMethodsEnum
            Return If([Enum].TryParse(text.Trim().ToUpperInvariant(), m), m, SIPMethodsEnum.UNKNOWN)
        End Function

        Friend Overrides Function FirstLine() As String
            Return $"{Method} {URI} SIP/2.0"
        End Function

        ''' <summary>A deep copy made by printing and parsing the request.</summary>
        Friend Function Copy() As SIPRequest
            Dim data = ToBytes()
            Dim c = CType(Parse(data, data.Length), SIPRequest)
            If c.Header.MaxForwards < 0 Then c.Header.MaxForwards = 70
            Return c
        End Function

        ''' <summary>A CANCEL or hop-by-hop ACK for this INVITE: same URI, top Via, Route and CSeq number.</summary>
        Friend Function CreateSibling(method As SIPMethodsEnum, toHeader As SIPToHeader) As SIPRequest
            Dim r As New SIPRequest(method, URI)
            r.Header.Vias.Add(Header.Vias(0))
            r.Header.Routes.AddRange(Header.Routes)
            r.Header.From = Header.From
            r.Header.To = toHeader
            r.Header.CallId = Header.CallId
            r.Header.CSeq = Header.CSeq
            r.Header.CSeqMethod = method
            Return r
        End Function
    End Class

    Public Class SIPResponse
        Inherits SIPMessage
        Friend StatusCode As Integer
        Friend ReasonPhrase As String

        ''' <summary>
        ''' A response to the request, sent back where the request came from. Every response to the
        ''' same request object carries the same To tag; dialog-making responses copy Record-Route.
        ''' </summary>
        Public Shared Function GetResponse(request As SIPRequest, status As SIPResponseStatusCodesEnum, reasonPhrase As String) As SIPResponse
            Dim code = CInt(status)
            Dim r As New SIPResponse With {.StatusCode = code, .ReasonPhrase = If(reasonPhrase, DefaultReason(code)),
                .Channel = request.Channel, .Connection = request.Connection, .RemoteEndPoint = request.RemoteEndPoint}
            With r.Header
                .MaxForwards = -1
                .Vias.AddRange(request.Header.Vias)
                .From = SIPNameAddr.Parse(Of SIPFromHeader)(request.Header.From.ToString())
                .To = SIPNameAddr.Parse(Of SIPToHeader)(request.Header.To.ToString())
                If .To.Tag Is Nothing AndAlso code > 100 Then .To.Tag = request.ResponseTag
                .CallId = request.Header.CallId
                .CSeq = request.Header.CSeq
                .CSeqMethod = request.Header.CSeqMethod
                If code > 100 AndAlso code < 300 AndAlso (request.Method = SIPMethodsEnum.INVITE OrElse request.Method = SIPMethodsEnum.REFER OrElse request.Method = SIPMethodsEnum.SUBSCRIBE) Then
                    .RecordRoutes.AddRange(request.Header.RecordRoutes)
                End If
            End With
            Return r
        End Function

        Private Shared Function DefaultReason(code As Integer) As String
            Select Case code
                Case 100 : Return "Trying"
                Case 180 : Return "Ringing"
                Case 200 : Return "OK"
                Case 202 : Return "Accepted"
                Case 486 : Return "Busy Here"
                Case 487 : Return "Request Terminated"
                Case 488 : Return "Not Acceptable Here"
                ' Casting a code that this stub's enum does not name gives a name that is just the
                ' number, so a response such as 401 read from the wire keeps its own reason
                ' phrase, but one built here would read "SIP/2.0 401 401".
                Case Else : Return CType(code, SIPResponseStatusCodesEnum).ToString()
            End Select
        End Function

        Friend Overrides Function FirstLine() As String
            Return $"SIP/2.0 {StatusCode} {ReasonPhrase}"
        End Function
    End Class

End Namespace
