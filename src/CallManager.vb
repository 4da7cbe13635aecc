' Runs a SIP soft phone on SIPSorcery: settings build a transport, a registration agent and
' SIPUserAgent instances that place, answer, hold, swap, transfer and hang up calls. State is one
' current CallRecord and at most one held one, each paired with a media session, audio source and
' user agent. FinalizeCurrentCall and FinalizeHeldCall end a call: they time it, stop the shared
' RecordingManager, optionally log it and raise events. Library callbacks, raw transport requests
' and two timers all reach those exits, so state changes on several threads. Library members are
' often found by reflection over candidate names and signatures.
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Net
Imports System.Reflection
Imports SIPSorcery.SIP
Imports SIPSorcery.Media
Imports SIPSorcery.SIP.App
Imports System.Threading
Imports SIPSorceryMedia.Abstractions

''' <summary>
''' The instance is touched from UI calls, SIPSorcery event callbacks and thread-pool timer
''' callbacks; _callStateLock is taken only inside FinalizeCurrentCall and FinalizeHeldCall, so
''' other members read and write the call fields without it.
''' </summary>
Public Class CallManager
    Private _recordingManager As RecordingManager
    Private _logger As DatabaseLogger
    ''' <summary>
    ''' Makes the snapshot-and-clear in the two finalize methods atomic, so when a timer poll and a
    ''' SIP event race to end the same call, one of them takes the record; the other finds Nothing,
    ''' and FinalizeCurrentCall then raises only CallEnded while FinalizeHeldCall returns silently.
    ''' </summary>
    Private _callStateLock As New Object()
    Private _settings As SoftPhoneSettings
    ''' <summary>
    ''' Set when dialing and already while an incoming call rings, so a non-null value means a call
    ''' exists, not that it is connected; HasPendingIncomingCall tells the ringing case apart.
    ''' </summary>
    Private _currentCall As CallRecord
    ''' <summary>
    ''' Filled by ToggleHoldAsync together with _heldMediaSession, _heldAudioSource and
    ''' _heldUserAgent; these four are moved, swapped and cleared as one group, and code that
    ''' changes one of them must change the other three.
    ''' </summary>
    Private _heldCall As CallRecord
    Private _isPaused As Boolean

    ''' <summary>
    ''' Raised by ToggleHoldAsync on hold and lowered on resume or in FinalizeHeldCall; a swap
    ''' leaves it as it is, since a call is still held.
    ''' </summary>
    Private _isOnHold As Boolean
    Private _isEnabled As Boolean = True

    Private _sipTransport As SIPTransport
    Private _registrationUserAgent As SIPRegistrationUserAgent
    ''' <summary>
    ''' The primary agent, created in SetupSipTransport; it alone has the incoming-call, DTMF and
    ''' agent-level cancel handlers attached.
    ''' </summary>
    Private _userAgent As SIPUserAgent
    ''' <summary>
    ''' Points at the agent carrying _currentCall; GetActiveUserAgent falls back to _userAgent when
    ''' it is Nothing, and FinalizeCurrentCall resets it to _userAgent.
    ''' </summary>
    Private _activeUserAgent As SIPUserAgent
    ''' <summary>
    ''' Created on first need by EnsureSecondaryUserAgent, so a second outgoing call can run while
    ''' the first is held on the primary.
    ''' </summary>
    Private _secondaryUserAgent As SIPUserAgent
    Private _mediaSession As VoIPMediaSession
    Private _heldMediaSession As VoIPMediaSession
    Private _audioSource As NAudioAudioSource
    Private _heldAudioSource As NAudioAudioSource
    Private _heldUserAgent As SIPUserAgent

    Private _isRegistered As Boolean
    ''' <summary>
    ''' Set between OnIncomingCall and the answer, rejection or cancellation of the ringing call;
    ''' HasPendingIncomingCall, Hangup, DialAsync and others branch on it, and FinalizeCurrentCall
    ''' clears it together with _pendingIncomingRequest.
    ''' </summary>
    Private _pendingIncomingUas As SIPServerUserAgent
    ''' <summary>
    ''' The original INVITE, kept so RejectIncomingAsync and HandleIncomingCancelAsync can answer it
    ''' and HandleIncomingNotifyAsync can match its Call-ID.
    ''' </summary>
    Private _pendingIncomingRequest As SIPRequest
    Private _incomingRingTimer As System.Threading.Timer
    Private _incomingCancelMonitor As System.Threading.Timer
    ''' <summary>
    ''' Milliseconds before an unanswered incoming call is ended; at zero StartIncomingRingTimeout
    ''' returns at once and no timeout is armed.
    ''' </summary>
    Private ReadOnly _incomingRingTimeoutMs As Integer = 0

    Public Event RegistrationStateChanged As EventHandler(Of String)
    Public Event CallStatusChanged As EventHandler(Of String)
    Public Event PhoneStatusChanged As EventHandler(Of String)
    Public Event CallLogged As EventHandler(Of CallRecord)
    Public Event CallEnded As EventHandler(Of String)
    Public Event IncomingCallReceived As EventHandler(Of String)
    Public Event DtmfReceived As EventHandler(Of String)

    Public ReadOnly Property HasPendingIncomingCall As Boolean
        Get
            Return _pendingIncomingUas IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ActiveCallNumber As String
        Get
            Return If(_currentCall IsNot Nothing, _currentCall.PhoneNumber, String.Empty)
        End Get
    End Property

    Public ReadOnly Property ActiveCallDirection As String
        Get
            Return If(_currentCall IsNot Nothing, _currentCall.Direction, String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Reads both the held record and the flag, so it stays True through a swap, when a current and
    ''' a held call coexist.
    ''' </summary>
    Public ReadOnly Property IsOnHold As Boolean
        Get
            Return _heldCall IsNot Nothing OrElse _isOnHold
        End Get
    End Property

    ''' <summary>
    ''' Fits arguments to one hold or unhold overload found by reflection, using only its parameter
    ''' count and types. The first parameter must accept the media session or, failing that, its RTP
    ''' session; a CancellationToken parameter gets CancellationToken.None and another value type
    ''' its default, such as False for Boolean or 0 for Integer. Returning Nothing tells
    ''' SetHoldStateAsync to skip this overload; that happens for more than three parameters, for an
    ''' unfillable single parameter, and for a reference-typed second of two.
    ''' </summary>
    Private Function BuildHoldArgs(parameters As ParameterInfo(), mediaSession As VoIPMediaSession, rtpSession As Object) As Object()
        Select Case parameters.Length
            Case 0
                Return Array.Empty(Of Object)()
            Case 1
                Dim parameterType = parameters(0).ParameterType
                If mediaSession IsNot Nothing AndAlso parameterType.IsInstanceOfType(mediaSession) Then
                    Return {mediaSession}
                End If
                If rtpSession IsNot Nothing AndAlso parameterType.IsInstanceOfType(rtpSession) Then
                    Return {rtpSession}
                End If
                ' A single CancellationToken parameter is filled without any session, so such an
                ' overload can be called even when no session exists.
                If parameterType Is GetType(CancellationToken) Then
                    Return {CancellationToken.None}
                End If
            Case 2
                Dim firstType = parameters(0).ParameterType
                Dim secondType = parameters(1).ParameterType
                Dim firstArg As Object = Nothing
                If mediaSession IsNot Nothing AndAlso firstType.IsInstanceOfType(mediaSession) Then
                    firstArg = mediaSession
                ElseIf rtpSession IsNot Nothing AndAlso firstType.IsInstanceOfType(rtpSession) Then
                    firstArg = rtpSession
                End If
                ' Overloads with two or three parameters need a session-shaped first argument;
                ' without one they are skipped.
                If firstArg Is Nothing Then Return Nothing
                If secondType Is GetType(CancellationToken) Then
                    Return {firstArg, CancellationToken.None}
                End If
                ' A reference-typed second parameter reaches the end of the Select and yields
                ' Nothing, so the overload is skipped.
                If secondType.IsValueType Then
                    Return {firstArg, Activator.CreateInstance(secondType)}
                End If
            ' Unlike the two-parameter case, a reference-typed second or third parameter here is
            ' passed Nothing instead of rejecting the overload.
            Case 3
                Dim firstType = parameters(0).ParameterType
                Dim secondType = parameters(1).ParameterType
                Dim thirdType = parameters(2).ParameterType
                Dim firstArg As Object = Nothing
                If mediaSession IsNot Nothing AndAlso firstType.IsInstanceOfType(mediaSession) Then
                    firstArg = mediaSession
                ElseIf rtpSession IsNot Nothing AndAlso firstType.IsInstanceOfType(rtpSession) Then
                    firstArg = rtpSession
                End If
                If firstArg Is Nothing Then Return Nothing
                Dim secondArg As Object = Nothing
                If secondType Is GetType(CancellationToken) Then
                    secondArg = CancellationToken.None
                ElseIf secondType.IsValueType Then
                    secondArg = Activator.CreateInstance(secondType)
                Else
                    secondArg = Nothing
                End If
                Dim thirdArg As Object = Nothing
                If thirdType Is GetType(CancellationToken) Then
                    thirdArg = CancellationToken.None
                ElseIf thirdType.IsValueType Then
                    thirdArg = Activator.CreateInstance(thirdType)
                Else
                    thirdArg = Nothing
                End If
                Return {firstArg, secondArg, thirdArg}
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks for a public instance property named RTPSession, RtpSession or Rtp, in that order, and
    ''' returns the first non-null value; a getter that throws counts as absent. Nothing here leaves
    ''' BuildHoldArgs with only the media session to offer.
    ''' </summary>
    Private Function GetRtpSession(mediaSession As VoIPMediaSession) As Object
        If mediaSession Is Nothing Then Return Nothing
        For Each propertyName In {"RTPSession", "RtpSession", "Rtp"}
            Dim prop = mediaSession.GetType().GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public)
            If prop Is Nothing Then Continue For
            Try
                Dim value = prop.GetValue(mediaSession)
                If value IsNot Nothing Then Return value
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reuses one secondary agent once made; it shares the transport and is wired to the Secondary
    ''' handlers, which pass True as isSecondary so failures and hang-ups can be routed to the right
    ''' leg. It gets no incoming-call, DTMF or cancel handlers.
    ''' </summary>
    Private Function EnsureSecondaryUserAgent() As SIPUserAgent
        If _secondaryUserAgent IsNot Nothing Then
            Return _secondaryUserAgent
        End If

        _secondaryUserAgent = New SIPUserAgent(_sipTransport, Nothing, False)
        AddHandler _secondaryUserAgent.ClientCallAnswered, AddressOf OnSipCallAnsweredSecondary
        AddHandler _secondaryUserAgent.ClientCallRinging, AddressOf OnSipCallRingingSecondary
        AddHandler _secondaryUserAgent.ClientCallFailed, AddressOf OnSipCallFailedSecondary
        AddHandler _secondaryUserAgent.OnCallHungup, AddressOf OnSipCallHungupSecondary
        Return _secondaryUserAgent
    End Function

    ''' <summary>
    ''' Ends the held leg. The held fields are taken and cleared together under the lock, and the
    ''' record is timed, and logged when logCall is True, outside it, so the logger call runs
    ''' without the lock held.
    ''' </summary>
    Private Sub FinalizeHeldCall(reason As String, logCall As Boolean)
        Dim heldCall As CallRecord = Nothing
        Dim stopRecording As Boolean

        SyncLock _callStateLock
            heldCall = _heldCall
            If heldCall Is Nothing Then
                Return
            End If

            ' One RecordingManager serves both legs, so the recording is stopped only when no
            ' current call remains; with a live current call the held record keeps whatever
            ' RecordingPath it had.
            stopRecording = (_currentCall Is Nothing)
            _heldCall = Nothing
            _heldMediaSession = Nothing
            _heldAudioSource = Nothing
            _heldUserAgent = Nothing
            _isOnHold = False
        End SyncLock

        If heldCall Is Nothing Then
            Return
        End If

        Try
            heldCall.EndTime = DateTime.Now
            ' Whole seconds since StartTime; CInt rounds half to even, so a 62.6-second span gives
            ' 63 and 62.5 gives 62.
            heldCall.DurationSeconds = CInt((heldCall.EndTime.Value - heldCall.StartTime).TotalSeconds)

            If stopRecording Then
                heldCall.RecordingPath = _recordingManager.StopRecording()
            End If

            If logCall Then
                _logger.LogCall(heldCall)
                RaiseEvent CallLogged(Me, heldCall)
            End If
        Catch ex As Exception
            ' State was already cleared, so a recording or logging error leaves the call ended but
            ' unlogged and is only reported as a status.
            RaiseEvent CallStatusChanged(Me, $"Held call finalize failed: {ex.Message}")
        End Try
    End Sub

    Public ReadOnly Property IsPaused As Boolean
        Get
            Return _isPaused
        End Get
    End Property

    Public ReadOnly Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
    End Property

    Public ReadOnly Property IsRegistered As Boolean
        Get
            Return _isRegistered
        End Get
    End Property

    ''' <summary>
    ''' Pausing leaves a call in progress alone; it makes incoming calls be logged as missed and
    ''' refused, blocks dialing and TransferBlindAsync, and turns an answer into a rejection.
    ''' </summary>
    Public Sub SetPaused(isPaused As Boolean)
        _isPaused = isPaused
        If _isPaused Then
            RaiseEvent PhoneStatusChanged(Me, "Phone paused")
        Else
            RaiseEvent PhoneStatusChanged(Me, "Phone ready")
        End If
    End Sub

    ''' <summary>
    ''' Only stores the collaborators; the SIP stack is built later by Initialize.
    ''' </summary>
    Public Sub New(recordingManager As RecordingManager, logger As DatabaseLogger)
        _recordingManager = recordingManager
        _logger = logger
    End Sub

    ''' <summary>
    ''' Keeps settings for later reads, prepares the log schema and builds the SIP stack. A failure
    ''' in either step is reported through CallStatusChanged instead of thrown, so callers learn of
    ''' it only from that event; if EnsureSchema throws, no transport is built.
    ''' </summary>
    Public Sub Initialize(settings As SoftPhoneSettings)
        _settings = settings
        _isEnabled = True
        Try
            _logger.EnsureSchema()
            RaiseEvent RegistrationStateChanged(Me, $"درحال اتصال به {_settings.SipServerIp}")
            SetupSipTransport()
            RaiseEvent PhoneStatusChanged(Me, $"تلفن آماده ({_settings.SipUsername})")
            RaiseEvent CallStatusChanged(Me, "در انتظار تماس")
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"خطا در راه‌اندازی: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' The text "TCP" in any letter case selects TCP; anything else, including empty text or no
    ''' settings yet, selects UDP.
    ''' </summary>
    Private Function GetConfiguredSipProtocol() As SIPProtocolsEnum
        If _settings IsNot Nothing AndAlso String.Equals(_settings.SipTransportProtocol, "TCP", StringComparison.OrdinalIgnoreCase) Then
            Return SIPProtocolsEnum.tcp
        End If
        Return SIPProtocolsEnum.udp
    End Function

    ''' <summary>
    ''' Forces the configured transport onto every URI built here, so the proxy, contact, call and
    ''' transfer targets agree with the single channel SetupSipTransport opens.
    ''' </summary>
    Private Function BuildSipUri(uriText As String) As SIPURI
        Dim sipUri As SIPURI = SIPURI.ParseSIPURI(uriText)
        sipUri.Protocol = GetConfiguredSipProtocol()
        Return sipUri
    End Function

    ''' <summary>
    ''' Rebuilds the whole stack. ShutdownSipStack runs first and clears _userAgent, so a repeated
    ''' call replaces the transport, registration agent and user agents instead of adding a second
    ''' set.
    ''' </summary>
    Private Sub SetupSipTransport()
        ShutdownSipStack()

        _sipTransport = New SIPTransport()

        Dim localIp = GetLocalIPv4Address()
        ' Binds to the address GetLocalIPv4Address picks, or to all interfaces when it finds none;
        ' the contact override below is skipped in that case.
        Dim bindAddress = If(localIp, IPAddress.Any)

        ' Exactly one channel is opened, on SipLocalPort, for the configured protocol.
        If GetConfiguredSipProtocol() = SIPProtocolsEnum.tcp Then
            Dim tcpChannel = New SIPTCPChannel(New IPEndPoint(bindAddress, _settings.SipLocalPort), False)
            _sipTransport.AddSIPChannel(tcpChannel)
        Else
            Dim udpChannel = New SIPUDPChannel(New IPEndPoint(bindAddress, _settings.SipLocalPort), False)
            _sipTransport.AddSIPChannel(udpChannel)
        End If
        ' Gives this class the raw OPTIONS, CANCEL, BYE and NOTIFY requests; see
        ' OnSipTransportRequestReceived.
        AddHandler _sipTransport.SIPTransportRequestReceived, AddressOf OnSipTransportRequestReceived

        _registrationUserAgent = CreateRegistrationUserAgent()
        ' Registration requests are sent to the configured server address and port.
        _registrationUserAgent.OutboundProxy = New SIPEndPoint(BuildSipUri($"sip:{_settings.SipServerIp}:{_settings.SipServerPort}"))
        ApplyRegistrationContactOverride(localIp)
        AddHandler _registrationUserAgent.RegistrationSuccessful, AddressOf OnRegistrationSucceeded
        AddHandler _registrationUserAgent.RegistrationFailed, AddressOf OnRegistrationFailed
        ' Registration runs in the background; its result arrives through the two handlers that
        ' set _isRegistered, which DialAsync requires and WaitForRegistrationAsync polls.
        _registrationUserAgent.Start()

        ' ShutdownSipStack normally leaves _userAgent Nothing, so this branch makes a fresh
        ' primary agent, attaches its handlers and makes it the active one.
        If _userAgent Is Nothing Then
            _userAgent = New SIPUserAgent(_sipTransport, Nothing, False)
            AddHandler _userAgent.ClientCallAnswered, AddressOf OnSipCallAnswered
            AddHandler _userAgent.ClientCallRinging, AddressOf OnSipCallRinging
            AddHandler _userAgent.ClientCallFailed, AddressOf OnSipCallFailed
            AddHandler _userAgent.OnCallHungup, AddressOf OnSipCallHungup
            AddHandler _userAgent.OnIncomingCall, AddressOf OnIncomingCall
            HookDtmfEvents()
            HookCancelEvents()
            _activeUserAgent = _userAgent
        End If

    End Sub

    ''' <summary>
    ''' Tears down in order: registration, primary agent, secondary agent, transport. One Try covers
    ''' every step, so an exception ends the teardown at that step and is swallowed without a
    ''' report.
    ''' </summary>
    Private Sub ShutdownSipStack()
        Try
            If _registrationUserAgent IsNot Nothing Then
                _registrationUserAgent.Stop(True)
                RemoveHandler _registrationUserAgent.RegistrationSuccessful, AddressOf OnRegistrationSucceeded
                RemoveHandler _registrationUserAgent.RegistrationFailed, AddressOf OnRegistrationFailed
            End If
            If _userAgent IsNot Nothing Then
                _userAgent.Hangup()
                _userAgent = Nothing
            End If
            If _secondaryUserAgent IsNot Nothing Then
                _secondaryUserAgent.Hangup()
                _secondaryUserAgent = Nothing
            End If
            If _sipTransport IsNot Nothing Then
                RemoveHandler _sipTransport.SIPTransportRequestReceived, AddressOf OnSipTransportRequestReceived
                _sipTransport.Shutdown()
                _sipTransport = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the state is unchanged. Disabling drops call state without logging it and
    ''' stops a running recording.
    ''' Re-enabling rebuilds the stack only after Initialize has supplied settings.
    ''' </summary>
    Public Sub SetEnabled(isEnabled As Boolean)
        If _isEnabled = isEnabled Then Return
        _isEnabled = isEnabled
        If Not _isEnabled Then
            ShutdownSipStack()
            _recordingManager.StopRecording()
            _currentCall = Nothing
            _heldCall = Nothing
            _heldMediaSession = Nothing
            _heldAudioSource = Nothing
            _heldUserAgent = Nothing
            _activeUserAgent = Nothing
            _pendingIncomingUas = Nothing
            _pendingIncomingRequest = Nothing
            _isRegistered = False
            RaiseEvent RegistrationStateChanged(Me, "Disabled")
            RaiseEvent PhoneStatusChanged(Me, "Phone disabled")
            RaiseEvent CallStatusChanged(Me, "Phone disabled")
        Else
            ' Without settings there is nothing to rebuild from, so enabling before Initialize
            ' only sets the flag; Initialize sets it to True itself.
            If _settings IsNot Nothing Then
                SetupSipTransport()
                RaiseEvent PhoneStatusChanged(Me, "Phone ready")
            End If
        End If
    End Sub

    ''' <summary>
    ''' _isRegistered is the flag DialAsync checks before placing a call.
    ''' </summary>
    Private Sub OnRegistrationSucceeded(registrationUri As SIPURI, response As SIPResponse)
        _isRegistered = True
        RaiseEvent RegistrationStateChanged(Me, "ثبت‌نام موفق")
    End Sub

    ''' <summary>
    ''' Dialing stays blocked until OnRegistrationSucceeded runs again; the library's reason text is
    ''' passed through in the status.
    ''' </summary>
    Private Sub OnRegistrationFailed(registrationUri As SIPURI, response As SIPResponse, reason As String)
        _isRegistered = False
        RaiseEvent RegistrationStateChanged(Me, $"ثبت‌نام ناموفق: {reason}")
    End Sub

    ''' <summary>
    ''' Fits one DTMF tone to a send method found by reflection. A single parameter takes the tone
    ''' as Char, as String, or as the byte code from MapDtmfByte; with two, the second gets
    ''' CancellationToken.None, a default value such as 0 for Integer, or Nothing for a reference
    ''' type. Returns Nothing when the first parameter cannot take the tone, for example a Byte
    ''' parameter with a tone outside 0-9, *, #, A-D, so SendDtmfAsync tries the next overload.
    ''' </summary>
    Private Function BuildDtmfArgs(parameters As ParameterInfo(), tone As Char) As Object()
        Select Case parameters.Length
            Case 1
                Dim parameterType = parameters(0).ParameterType
                If parameterType Is GetType(Char) Then
                    Return {tone}
                End If
                If parameterType Is GetType(String) Then
                    Return {tone.ToString()}
                End If
                If parameterType Is GetType(Byte) Then
                    Dim mapped = MapDtmfByte(tone)
                    If mapped.HasValue Then
                        Return {mapped.Value}
                    End If
                End If
            Case 2
                Dim firstType = parameters(0).ParameterType
                Dim secondType = parameters(1).ParameterType
                Dim firstArg As Object = Nothing
                If firstType Is GetType(Char) Then
                    firstArg = tone
                ElseIf firstType Is GetType(String) Then
                    firstArg = tone.ToString()
                ElseIf firstType Is GetType(Byte) Then
                    Dim mapped = MapDtmfByte(tone)
                    If mapped.HasValue Then
                        firstArg = mapped.Value
                    End If
                End If
                If firstArg Is Nothing Then Return Nothing
                Dim secondArg As Object = Nothing
                If secondType Is GetType(CancellationToken) Then
                    secondArg = CancellationToken.None
                ElseIf secondType.IsValueType Then
                    secondArg = Activator.CreateInstance(secondType)
                End If
                Return {firstArg, secondArg}
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces each character that is invalid in a file name with an underscore and prefixes
    ''' "call_"; "100/2" becomes "call_100_2", and Nothing becomes "call_".
    ''' </summary>
    Private Function BuildRecordingName(number As String) As String
        Dim invalidChars = System.IO.Path.GetInvalidFileNameChars()
        Dim chars = If(number, String.Empty).ToCharArray()
        For i = 0 To chars.Length - 1
            If Array.IndexOf(invalidChars, chars(i)) >= 0 Then
                chars(i) = "_"c
            End If
        Next
        Return $"call_{New String(chars)}"
    End Function

    ''' <summary>
    ''' Returns the tone's position in the list after upper-casing: '5' gives 5, '*' 10, '#' 11 and
    ''' 'd' 15; anything else gives Nothing. MapDtmfTone is its inverse for received tones.
    ''' </summary>
    Private Function MapDtmfByte(tone As Char) As Byte?
        Dim toneList = "0123456789*#ABCD"
        Dim index = toneList.IndexOf(Char.ToUpperInvariant(tone))
        If index >= 0 Then
            Return CByte(index)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Limits both sending and receiving to PCMU and PCMA and stores the audio source in
    ''' _audioSource, replacing whatever was there; a held call's source is kept because
    ''' ToggleHoldAsync has moved it to _heldAudioSource. When the source is not an
    ''' NAudioAudioSource, _audioSource becomes Nothing and playback reports it is not ready.
    ''' </summary>
    Private Function CreateConfiguredMediaSession() As VoIPMediaSession
        Dim session = MediaHelpers.CreateMediaSession()
        If session.Media IsNot Nothing Then
            session.Media.AudioSource?.RestrictFormats(Function(f) f.Codec = AudioCodecsEnum.PCMU OrElse f.Codec = AudioCodecsEnum.PCMA)
            session.Media.AudioSink?.RestrictFormats(Function(f) f.Codec = AudioCodecsEnum.PCMU OrElse f.Codec = AudioCodecsEnum.PCMA)
            _audioSource = TryCast(session.Media.AudioSource, NAudioAudioSource)
        End If
        ' RTP is accepted from any remote address, not only from the one negotiated for the call.
        session.AcceptRtpFromAny = True
        Return session
    End Function

    ''' <summary>
    ''' Falls back to the primary agent when no active one is set; gives Nothing when neither
    ''' exists.
    ''' </summary>
    Private Function GetActiveUserAgent() As SIPUserAgent
        Return If(_activeUserAgent, _userAgent)
    End Function

    ''' <summary>
    ''' Only one call may ring at a time, and none while a call is current or held. A caller who
    ''' finds the line busy gets 486 Busy Here.
    ''' </summary>
    Private Sub OnIncomingCall(userAgent As SIPUserAgent, sipRequest As SIPRequest)
        ' The busy test uses _currentCall, which is set both during an outgoing dial and while an
        ' earlier call rings, so either one makes a second caller get busy.
        If _currentCall IsNot Nothing OrElse _pendingIncomingUas IsNot Nothing OrElse _heldCall IsNot Nothing Then
            ' The busy reply is started but not awaited.
            _sipTransport?.SendResponseAsync(SIPResponse.GetResponse(sipRequest, SIPResponseStatusCodesEnum.BusyHere, Nothing))
            RaiseEvent CallStatusChanged(Me, "Incoming call rejected: line busy.")
            Return
        End If

        Try
            ' Each step of the chain tolerates a missing part, giving Nothing, which the records
            ' below turn into "Unknown".
            Dim callerId = sipRequest?.Header?.From?.FromURI?.User
            If Not _isEnabled Then
                If _sipTransport IsNot Nothing Then
                    ' The reply runs on a pool task that is not awaited, so its failure never
                    ' reaches the Catch below.
                    Task.Run(Async Function()
                                 Dim busyResponse = SIPResponse.GetResponse(sipRequest, SIPResponseStatusCodesEnum.BusyHere, Nothing)
                                 Await _sipTransport.SendResponseAsync(busyResponse)
                             End Function)
                End If
                RaiseEvent CallStatusChanged(Me, "Incoming call rejected (disabled)")
                RaiseEvent PhoneStatusChanged(Me, "Phone disabled")
                Return
            End If

            ' A paused phone still logs the caller as a zero-second Missed call and raises
            ' IncomingCallReceived with the number before refusing with 486 Busy Here.
            If _isPaused Then
                Dim missedCall = New CallRecord() With {
                    .PhoneNumber = If(String.IsNullOrWhiteSpace(callerId), "Unknown", callerId),
                    .Direction = "Missed",
                    .ExtensionNumber = _settings.SipUsername,
                    .StartTime = DateTime.Now,
                    .EndTime = DateTime.Now,
                    .DurationSeconds = 0
                }
                ' A logging error is reported and does not stop the busy reply below.
                Try
                    _logger.LogCall(missedCall)
                    RaiseEvent CallLogged(Me, missedCall)
                Catch ex As Exception
                    RaiseEvent CallStatusChanged(Me, $"Missed call log failed: {ex.Message}")
                End Try
                RaiseEvent IncomingCallReceived(Me, missedCall.PhoneNumber)
                If _sipTransport IsNot Nothing Then
                    Task.Run(Async Function()
                                 Dim busyResponse = SIPResponse.GetResponse(sipRequest, SIPResponseStatusCodesEnum.BusyHere, Nothing)
                                 Await _sipTransport.SendResponseAsync(busyResponse)
                             End Function)
                End If
                RaiseEvent CallStatusChanged(Me, "Incoming call rejected (paused)")
                RaiseEvent PhoneStatusChanged(Me, "Phone paused")
                Return
            End If
            ' The request is stored before AcceptCall and SendRingingResponse, which reads
            ' _pendingIncomingUas; RejectIncomingAsync and HandleIncomingCancelAsync later answer
            ' this stored INVITE.
            _pendingIncomingRequest = sipRequest
            _pendingIncomingUas = userAgent.AcceptCall(sipRequest)
            SendRingingResponse(sipRequest)
            ' Cancel events of this server agent are bound per call, in addition to the
            ' agent-level ones bound once in SetupSipTransport.
            HookUasCancelEvents(_pendingIncomingUas)
            ' Created at ring time so the busy test and ActiveCallNumber see it;
            ' AnswerIncomingAsync resets StartTime on answer, so an answered call's logged
            ' duration excludes ringing.
            _currentCall = New CallRecord() With {
                .PhoneNumber = If(String.IsNullOrWhiteSpace(callerId), "Unknown", callerId),
                .Direction = "Incoming",
                .ExtensionNumber = _settings.SipUsername,
                .StartTime = DateTime.Now
            }

            RaiseEvent CallStatusChanged(Me, "Incoming call ringing...")
            RaiseEvent PhoneStatusChanged(Me, "Incoming call")
            RaiseEvent IncomingCallReceived(Me, _currentCall.PhoneNumber)
            ' Timers start last, after the state they inspect is in place.
            StartIncomingRingTimeout()
            StartIncomingCancelMonitor()
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"Incoming call error: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' One-shot: the period of -1 disables repeating, so the callback runs once on a pool thread
    ''' after the timeout. It does nothing when the call was answered or ended meanwhile, since
    ''' answering clears _pendingIncomingUas; otherwise it ends the call unlogged. An earlier timer
    ''' is disposed first.
    ''' </summary>
    Private Sub StartIncomingRingTimeout()
        If _incomingRingTimeoutMs <= 0 Then Return
        StopIncomingRingTimeout()
        _incomingRingTimer = New System.Threading.Timer(Sub()
                                                            Try
                                                                If _pendingIncomingUas Is Nothing OrElse _currentCall Is Nothing Then
                                                                    Return
                                                                End If
                                                                RaiseEvent CallStatusChanged(Me, "Incoming ring timeout")
                                                                FinalizeCurrentCall("Incoming ring timeout", False)
                                                                RaiseEvent PhoneStatusChanged(Me, "Phone ready")
                                                            Catch
                                                            End Try
                                                        End Sub, Nothing, _incomingRingTimeoutMs, -1)
    End Sub

    Private Sub StopIncomingRingTimeout()
        If _incomingRingTimer IsNot Nothing Then
            _incomingRingTimer.Dispose()
            _incomingRingTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Polls the ringing call's server agent every 500 ms, first after 500 ms, and ends the call
    ''' unlogged once IsUasCancelled reports it cancelled. A second start while one runs is ignored;
    ''' the timer disposes itself once no call is pending, and answering, rejecting or finalizing
    ''' stop it too.
    ''' </summary>
    Private Sub StartIncomingCancelMonitor()
        If _incomingCancelMonitor IsNot Nothing Then Return
        _incomingCancelMonitor = New System.Threading.Timer(Sub()
                                                                Try
                                                                    Dim uas = _pendingIncomingUas
                                                                    If uas Is Nothing Then
                                                                        StopIncomingCancelMonitor()
                                                                        Return
                                                                    End If
                                                                    If IsUasCancelled(uas) Then
                                                                        RaiseEvent CallStatusChanged(Me, "Incoming call cancelled (poll)")
                                                                        FinalizeCurrentCall("Call cancelled", False)
                                                                        RaiseEvent PhoneStatusChanged(Me, "Phone ready")
                                                                    End If
                                                                Catch
                                                                End Try
                                                            End Sub, Nothing, 500, 500)
    End Sub

    Private Sub StopIncomingCancelMonitor()
        If _incomingCancelMonitor IsNot Nothing Then
            _incomingCancelMonitor.Dispose()
            _incomingCancelMonitor = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Infers cancellation by reflection in two passes: first, any Boolean property among the
    ''' listed flag names that reads True; then any listed state property whose text, lower-cased,
    ''' contains cancel, terminate, hangup or failed, so an enum value named Cancelled or Terminated
    ''' counts. Missing properties and throwing getters count as not cancelled, giving False.
    ''' </summary>
    Private Function IsUasCancelled(uas As SIPServerUserAgent) As Boolean
        If uas Is Nothing Then
            Return False
        End If
        Dim uasType = uas.GetType()
        For Each propName In {"IsCancelled", "IsCanceled", "IsCallCancelled", "IsCallCanceled", "IsHungup", "IsTerminated"}
            Dim prop = uasType.GetProperty(propName)
            If prop IsNot Nothing AndAlso prop.PropertyType Is GetType(Boolean) Then
                Dim value = False
                Try
                    value = CBool(prop.GetValue(uas))
                Catch
                End Try
                If value Then
                    Return True
                End If
            End If
        Next
        For Each propName In {"State", "UASState", "CallState", "DialogueState"}
            Dim prop = uasType.GetProperty(propName)
            If prop Is Nothing Then
                Continue For
            End If
            Dim value As String = Nothing
            Try
                Dim raw = prop.GetValue(uas)
                If raw IsNot Nothing Then
                    value = raw.ToString().ToLowerInvariant()
                End If
            Catch
            End Try
            If String.IsNullOrWhiteSpace(value) Then
                Continue For
            End If
            If value.Contains("cancel") OrElse value.Contains("terminate") OrElse value.Contains("hangup") OrElse value.Contains("failed") Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sends 180 Ringing for the new call. The server agent's Progress method is preferred, called
    ''' by reflection with the status code and its remaining parameters, up to four in all, padded
    ''' with Nothing; when no Progress exists or it throws, a plain 180 built from the request goes
    ''' out through the transport instead.
    ''' </summary>
    Private Sub SendRingingResponse(sipRequest As SIPRequest)
        If sipRequest Is Nothing Then
            Return
        End If

        If _pendingIncomingUas IsNot Nothing Then
            Try
                Dim uasType = _pendingIncomingUas.GetType()
                Dim progress = uasType.GetMethod("Progress")
                If progress IsNot Nothing Then
                    Dim parameters = progress.GetParameters()
                    Dim args As Object()
                    If parameters.Length = 4 Then
                        args = {SIPResponseStatusCodesEnum.Ringing, Nothing, Nothing, Nothing}
                    ElseIf parameters.Length = 3 Then
                        args = {SIPResponseStatusCodesEnum.Ringing, Nothing, Nothing}
                    ElseIf parameters.Length = 2 Then
                        args = {SIPResponseStatusCodesEnum.Ringing, Nothing}
                    Else
                        ' Any other parameter count gets just the status code; if that does not
                        ' fit, Invoke throws and the transport fallback runs.
                        args = {SIPResponseStatusCodesEnum.Ringing}
                    End If
                    progress.Invoke(_pendingIncomingUas, args)
                    RaiseEvent CallStatusChanged(Me, "Ringing response sent (UAS)")
                    Return
                End If
            Catch ex As Exception
                RaiseEvent CallStatusChanged(Me, $"Ringing response failed: {ex.Message}")
            End Try
        End If

        If _sipTransport Is Nothing Then
            Return
        End If

        Try
            Dim ringToneResponse = SIPResponse.GetResponse(sipRequest, SIPResponseStatusCodesEnum.Ringing, Nothing)
            ' The send is not awaited, so the status is raised before it completes and a failure
            ' inside the task is not caught here.
            _sipTransport.SendResponseAsync(ringToneResponse)
            RaiseEvent CallStatusChanged(Me, "Ringing response sent (transport)")
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"Ringing response failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Sets the registration contact to user@localIP:localPort with the configured transport, so
    ''' requests for this user are aimed at the bound address. The ContactURI property is tried
    ''' first; a ContactHost property receives only the address. Nothing changes when no local
    ''' address was found or neither property exists.
    ''' </summary>
    Private Sub ApplyRegistrationContactOverride(localIp As IPAddress)
        If localIp Is Nothing Then Return
        If _registrationUserAgent Is Nothing Then Return

        Dim contactUri = BuildSipUri($"sip:{_settings.SipUsername}@{localIp}:{_settings.SipLocalPort}")
        Dim uaType = _registrationUserAgent.GetType()
        Dim contactProp = uaType.GetProperty("ContactURI")
        If contactProp IsNot Nothing Then
            contactProp.SetValue(_registrationUserAgent, contactUri)
            RaiseEvent CallStatusChanged(Me, $"Contact set: {contactUri}")
            Return
        End If

        Dim contactHostProp = uaType.GetProperty("ContactHost")
        If contactHostProp IsNot Nothing Then
            contactHostProp.SetValue(_registrationUserAgent, localIp.ToString())
            RaiseEvent CallStatusChanged(Me, $"Contact host set: {localIp}:{_settings.SipLocalPort}")
        End If
    End Sub

    ''' <summary>
    ''' Builds the registration agent by trying argument lists in the order written and, for each,
    ''' every public constructor with the same parameter count. A non-null argument must be an
    ''' instance of the parameter type, so a boxed Integer such as 3600 fits only an Integer
    ''' parameter; a Nothing argument fits any slot. The first matching constructor that does not
    ''' throw is used. When none works, Activator tries the four-argument list, and its exception,
    ''' if any, reaches the caller.
    ''' </summary>
    Private Function CreateRegistrationUserAgent() As SIPRegistrationUserAgent
        Dim proxyUri = BuildSipUri($"sip:{_settings.SipServerIp}:{_settings.SipServerPort}")
        Dim candidates As Object()() = {
            New Object() {_sipTransport, _settings.SipUsername, _settings.SipPassword, proxyUri},
            New Object() {_sipTransport, _settings.SipUsername, _settings.SipPassword, proxyUri, 3600},
            New Object() {_sipTransport, _settings.SipUsername, _settings.SipPassword, proxyUri, 3600, 60, 60, 3, False, False},
            New Object() {_sipTransport, _settings.SipUsername, _settings.SipPassword, proxyUri, 3600, 60, 60, 3},
            New Object() {_sipTransport, _settings.SipUsername, _settings.SipPassword, _settings.SipServerIp, 3600, 60, 60, 3, False, False}
        }
        Dim uaType = GetType(SIPRegistrationUserAgent)
        For Each args In candidates
            For Each ctor In uaType.GetConstructors()
                Dim parameters = ctor.GetParameters()
                If parameters.Length <> args.Length Then
                    Continue For
                End If
                Dim match = True
                For i = 0 To parameters.Length - 1
                    ' A Nothing setting, such as an unset password, skips the type test for its
                    ' slot.
                    If args(i) Is Nothing Then
                        Continue For
                    End If
                    If Not parameters(i).ParameterType.IsInstanceOfType(args(i)) Then
                        match = False
                        Exit For
                    End If
                Next
                If Not match Then
                    Continue For
                End If
                Try
                    Return CType(ctor.Invoke(args), SIPRegistrationUserAgent)
                Catch
                End Try
            Next
        Next
        Return CType(Activator.CreateInstance(uaType, New Object() {_sipTransport, _settings.SipUsername, _settings.SipPassword, proxyUri}), SIPRegistrationUserAgent)
    End Function

    ''' <summary>
    ''' Picks the local IPv4 address for binding and the contact. It keeps addresses of adapters
    ''' that are up, skipping loopback and link-local ones, then prefers the first whose first three
    ''' octets equal the server's: with candidates a.b.c.5 and d.e.f.9 and server a.b.c.1, a.b.c.5
    ''' is chosen. A server given as a host name does not parse, so the first candidate is used;
    ''' with no candidates, Nothing.
    ''' </summary>
    Public Function GetLocalIPv4Address() As IPAddress
        Dim serverIp As IPAddress = Nothing
        If Not String.IsNullOrWhiteSpace(_settings?.SipServerIp) Then
            IPAddress.TryParse(_settings.SipServerIp, serverIp)
        End If
        Dim candidates As New List(Of IPAddress)
        For Each adapter In NetworkInterface.GetAllNetworkInterfaces()
            If adapter.OperationalStatus <> OperationalStatus.Up Then
                Continue For
            End If
            For Each unicast In adapter.GetIPProperties().UnicastAddresses
                Dim address = unicast.Address
                If address.AddressFamily <> AddressFamily.InterNetwork Then
                    Continue For
                End If
                If IPAddress.IsLoopback(address) Then
                    Continue For
                End If
                Dim addressText = address.ToString()
                If addressText.StartsWith("169.254.", StringComparison.Ordinal) Then
                    Continue For
                End If
                candidates.Add(address)
            Next
        Next
        If serverIp IsNot Nothing AndAlso candidates.Count > 0 Then
            For Each candidate In candidates
                If IsSame24Subnet(candidate, serverIp) Then
                    Return candidate
                End If
            Next
        End If
        Return candidates.FirstOrDefault()
    End Function

    ''' <summary>
    ''' Compares the first three bytes, which for IPv4 means the same /24 network.
    ''' </summary>
    Private Function IsSame24Subnet(first As IPAddress, second As IPAddress) As Boolean
        Dim firstBytes = first.GetAddressBytes()
        Dim secondBytes = second.GetAddressBytes()
        Return firstBytes(0) = secondBytes(0) AndAlso firstBytes(1) = secondBytes(1) AndAlso firstBytes(2) = secondBytes(2)
    End Function

    Private Sub OnSipCallRinging(uac As ISIPClientUserAgent, e As SIPResponse)
        HandleCallRinging(False)
    End Sub

    Private Sub OnSipCallRingingSecondary(uac As ISIPClientUserAgent, e As SIPResponse)
        HandleCallRinging(True)
    End Sub

    ''' <summary>
    ''' Both agents report the same status.
    ''' </summary>
    Private Sub HandleCallRinging(isSecondary As Boolean)
        RaiseEvent CallStatusChanged(Me, "Ringing...")
    End Sub

    Private Sub OnSipCallAnswered(uac As ISIPClientUserAgent, e As SIPResponse)
        HandleCallAnswered(False)
    End Sub

    Private Sub OnSipCallAnsweredSecondary(uac As ISIPClientUserAgent, e As SIPResponse)
        HandleCallAnswered(True)
    End Sub

    ''' <summary>
    ''' The outgoing call's StartTime moves from dial time to answer time, so the logged duration
    ''' counts talk time; the recording, started in DialAsync, keeps running from dial time.
    ''' </summary>
    Private Sub HandleCallAnswered(isSecondary As Boolean)
        If _currentCall IsNot Nothing Then
            _currentCall.StartTime = DateTime.Now
        End If
        RaiseEvent CallStatusChanged(Me, "Call answered")
        RaiseEvent PhoneStatusChanged(Me, "Call connected")
    End Sub

    Private Sub OnSipCallFailed(uac As ISIPClientUserAgent, reason As String, response As SIPResponse)
        HandleCallFailed(False, reason)
    End Sub

    Private Sub OnSipCallFailedSecondary(uac As ISIPClientUserAgent, reason As String, response As SIPResponse)
        HandleCallFailed(True, reason)
    End Sub

    ''' <summary>
    ''' Routes a failure to one leg; failures are never logged. A failure on the secondary agent
    ''' ends the current call. On the primary, when the secondary is active and a call is held, the
    ''' failing call is the held one: with A held on the primary and B dialing on the secondary, a
    ''' primary failure ends A and leaves B up.
    ''' </summary>
    Private Sub HandleCallFailed(isSecondary As Boolean, reason As String)
        RaiseEvent CallStatusChanged(Me, $"Call failed: {reason}")
        StopAudioFilePlayback()

        If isSecondary Then
            FinalizeCurrentCall("Call failed", False)
            Return
        End If

        If _activeUserAgent Is _secondaryUserAgent AndAlso _heldCall IsNot Nothing Then
            FinalizeHeldCall("Call failed", False)
        Else
            FinalizeCurrentCall("Call failed", False)
        End If
    End Sub

    Private Sub OnSipCallHungup(dialogue As SIPDialogue)
        HandleCallHungup(False)
    End Sub

    Private Sub OnSipCallHungupSecondary(dialogue As SIPDialogue)
        HandleCallHungup(True)
    End Sub

    ''' <summary>
    ''' Same routing as HandleCallFailed, but hung-up calls are logged and failed calls are not, and
    ''' a hang-up on the secondary agent ends the held call when a swap put it there.
    ''' </summary>
    Private Sub HandleCallHungup(isSecondary As Boolean)
        RaiseEvent CallStatusChanged(Me, "Call hung up")
        StopAudioFilePlayback()

        If isSecondary Then
            ' After a swap the held call can sit on the secondary agent; a hang-up there then
            ' belongs to it rather than to the current call.
            If _heldUserAgent Is _secondaryUserAgent AndAlso _heldCall IsNot Nothing Then
                FinalizeHeldCall("Call hung up", True)
            Else
                FinalizeCurrentCall("Call hung up", True)
            End If
            Return
        End If

        ' With B active on the secondary and A held on the primary, a primary hang-up ends and
        ' logs A.
        If _activeUserAgent Is _secondaryUserAgent AndAlso _heldCall IsNot Nothing Then
            FinalizeHeldCall("Call hung up", True)
        Else
            FinalizeCurrentCall("Call hung up", True)
        End If
    End Sub

    ''' <summary>
    ''' Ends the current call: takes and clears the record and the ringing fields under the lock and
    ''' hands the active role back to the primary agent. Without a record it only raises CallEnded;
    ''' otherwise it times the call, stops the recording whether or not a held call remains, logs
    ''' when asked, and in Finally stops playback and the ringing timers and raises CallEnded, so
    ''' that event fires once per call of this method even after an error.
    ''' </summary>
    Private Sub FinalizeCurrentCall(reason As String, logCall As Boolean)
        Dim callToFinalize As CallRecord = Nothing

        SyncLock _callStateLock
            callToFinalize = _currentCall
            _currentCall = Nothing
            _pendingIncomingUas = Nothing
            _pendingIncomingRequest = Nothing
            _activeUserAgent = _userAgent
        End SyncLock

        If callToFinalize Is Nothing Then
            RaiseEvent CallEnded(Me, reason)
            Return
        End If

        Try
            callToFinalize.EndTime = DateTime.Now
            callToFinalize.DurationSeconds = CInt((callToFinalize.EndTime.Value - callToFinalize.StartTime).TotalSeconds)
            callToFinalize.RecordingPath = _recordingManager.StopRecording()

            If logCall Then
                _logger.LogCall(callToFinalize)
                RaiseEvent CallLogged(Me, callToFinalize)
            End If
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"Call finalize failed: {ex.Message}")
        Finally
            StopAudioFilePlayback()
            StopIncomingRingTimeout()
            StopIncomingCancelMonitor()
            RaiseEvent CallEnded(Me, reason)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for a parameterless Cancel, then CancelCall, on the active agent and invokes it; a
    ''' missing method or an exception is ignored, so Hangup continues to the hang-up step.
    ''' </summary>
    Private Sub TryCancelOutgoingCall()
        Dim active = GetActiveUserAgent()
        If active Is Nothing Then
            Return
        End If
        Dim uaType = active.GetType()
        Dim cancelMethod = uaType.GetMethod("Cancel", Type.EmptyTypes)
        If cancelMethod Is Nothing Then
            cancelMethod = uaType.GetMethod("CancelCall", Type.EmptyTypes)
        End If
        If cancelMethod Is Nothing Then
            Return
        End If
        Try
            cancelMethod.Invoke(active, Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Picks one case in order: a ringing call is rejected; with only a held call, its agent hangs
    ''' up and the held call is logged; with nothing, a status is raised; otherwise the current call
    ''' is cancelled or hung up and logged. With both a current and a held call, only the current
    ''' one ends and the held one stays parked.
    ''' </summary>
    Public Sub Hangup()
        If _pendingIncomingUas IsNot Nothing Then
            ' RejectIncomingAsync runs on a pool task that is not awaited, so Hangup returns
            ' before the 486 is sent and the call is finalized.
            Task.Run(AddressOf RejectIncomingAsync)
            Return
        ElseIf _currentCall Is Nothing AndAlso _heldCall IsNot Nothing Then
            Try
                ' The held call's own agent is used, falling back to the primary when none was
                ' recorded.
                Dim heldUserAgent = If(_heldUserAgent, _userAgent)
                heldUserAgent?.Hangup()
            Catch ex As Exception
                RaiseEvent CallStatusChanged(Me, $"Hangup failed: {ex.Message}")
            Finally
                StopAudioFilePlayback()
                StopIncomingRingTimeout()
                StopIncomingCancelMonitor()
                FinalizeHeldCall("Call ended", True)
                RaiseEvent PhoneStatusChanged(Me, "Phone ready")
            End Try
        ElseIf _currentCall Is Nothing Then
            RaiseEvent CallStatusChanged(Me, "No active call to hang up.")
        Else
            Try
                TryCancelOutgoingCall()
                GetActiveUserAgent()?.Hangup()
            Catch ex As Exception
                RaiseEvent CallStatusChanged(Me, $"Hangup failed: {ex.Message}")
            Finally
                StopAudioFilePlayback()
                StopIncomingRingTimeout()
                StopIncomingCancelMonitor()
                FinalizeCurrentCall("Call ended", True)
                RaiseEvent PhoneStatusChanged(Me, "Phone ready")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Acts on the current call's source only; a held call's source is in _heldAudioSource and is
    ''' not stopped here.
    ''' </summary>
    Public Sub StopAudioFilePlayback()
        _audioSource?.StopAudioFile()
    End Sub

    ''' <summary>
    ''' For each cancel-style event the primary agent's type declares, binds the first private
    ''' handler in the list whose signature fits the event's delegate; CreateDelegate throws for a
    ''' misfit, which moves on to the next name. Several events can be bound, each to one handler.
    ''' The handlers are found by name, so renaming OnCallCancelledUas or its siblings breaks the
    ''' binding without a compile error.
    ''' </summary>
    Private Sub HookCancelEvents()
        If _userAgent Is Nothing Then Return
        Dim uaType = _userAgent.GetType()
        For Each eventName In {
            "OnCallCancelled", "OnCallCanceled",
            "ServerCallCancelled", "ServerCallCanceled",
            "ClientCallCancelled", "ClientCallCanceled"
        }
            Dim eventInfo = uaType.GetEvent(eventName)
            If eventInfo Is Nothing Then Continue For
            For Each handlerName In {
                "OnCallCancelledUas",
                "OnCallCancelledDialogue",
                "OnCallCancelledString",
                "OnCallCancelled"
            }
                Dim handler = Me.GetType().GetMethod(handlerName, BindingFlags.Instance Or BindingFlags.NonPublic)
                If handler Is Nothing Then Continue For
                Try
                    Dim del = [Delegate].CreateDelegate(eventInfo.EventHandlerType, Me, handler)
                    eventInfo.AddEventHandler(_userAgent, del)
                    RaiseEvent CallStatusChanged(Me, $"Cancel handler attached: {eventName}/{handlerName}")
                    Exit For
                Catch
                    Continue For
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same binding for one ringing call's server agent, from a shorter list of events and with
    ''' only the server-agent and parameterless handlers as candidates.
    ''' </summary>
    Private Sub HookUasCancelEvents(uas As SIPServerUserAgent)
        If uas Is Nothing Then Return
        Dim uasType = uas.GetType()
        For Each eventName In {
            "ServerCallCancelled", "ServerCallCanceled",
            "OnCallCancelled", "OnCallCanceled"
        }
            Dim eventInfo = uasType.GetEvent(eventName)
            If eventInfo Is Nothing Then Continue For
            For Each handlerName In {
                "OnCallCancelledUas",
                "OnCallCancelled"
            }
                Dim handler = Me.GetType().GetMethod(handlerName, BindingFlags.Instance Or BindingFlags.NonPublic)
                If handler Is Nothing Then Continue For
                Try
                    Dim del = [Delegate].CreateDelegate(eventInfo.EventHandlerType, Me, handler)
                    eventInfo.AddEventHandler(uas, del)
                    RaiseEvent CallStatusChanged(Me, $"UAS cancel handler attached: {eventName}/{handlerName}")
                    Exit For
                Catch
                    Continue For
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reached only through the reflection binding above. Each of these cancel handlers ends
    ''' whatever is in _currentCall unlogged and reports the phone ready.
    ''' </summary>
    Private Sub OnCallCancelledUas(uas As SIPServerUserAgent)
        RaiseEvent CallStatusChanged(Me, "Incoming call cancelled")
        FinalizeCurrentCall("Call cancelled", False)
        RaiseEvent PhoneStatusChanged(Me, "Phone ready")
    End Sub

    Private Sub OnCallCancelledDialogue(dialogue As SIPDialogue)
        RaiseEvent CallStatusChanged(Me, "Incoming call cancelled")
        FinalizeCurrentCall("Call cancelled", False)
        RaiseEvent PhoneStatusChanged(Me, "Phone ready")
    End Sub

    Private Sub OnCallCancelledString(reason As String)
        RaiseEvent CallStatusChanged(Me, $"Incoming call cancelled: {reason}")
        FinalizeCurrentCall("Call cancelled", False)
        RaiseEvent PhoneStatusChanged(Me, "Phone ready")
    End Sub

    Private Sub OnCallCancelled()
        RaiseEvent CallStatusChanged(Me, "Incoming call cancelled")
        FinalizeCurrentCall("Call cancelled", False)
        RaiseEvent PhoneStatusChanged(Me, "Phone ready")
    End Sub

    ''' <summary>
    ''' Unlike the cancel hooks, binding stops after the first success overall, so at most one DTMF
    ''' event is handled; the candidate handlers cover Char, String, and Byte with an Integer or
    ''' TimeSpan duration.
    ''' </summary>
    Private Sub HookDtmfEvents()
        If _userAgent Is Nothing Then Return
        Dim uaType = _userAgent.GetType()
        For Each eventName In {"OnDtmfTone", "OnDtmfToneReceived", "DtmfToneReceived"}
            Dim eventInfo = uaType.GetEvent(eventName)
            If eventInfo Is Nothing Then Continue For
            For Each handlerName In {
                "OnDtmfToneChar",
                "OnDtmfToneString",
                "OnDtmfToneByteDuration",
                "OnDtmfToneByteTimeSpan"
            }
                Dim handler = Me.GetType().GetMethod(handlerName, BindingFlags.Instance Or BindingFlags.NonPublic)
                If handler Is Nothing Then Continue For
                Try
                    Dim del = [Delegate].CreateDelegate(eventInfo.EventHandlerType, Me, handler)
                    eventInfo.AddEventHandler(_userAgent, del)
                    RaiseEvent CallStatusChanged(Me, $"DTMF handler attached: {eventName}/{handlerName}")
                    Return
                Catch
                End Try
            Next
        Next
    End Sub

    Private Sub OnDtmfToneChar(tone As Char)
        RaiseEvent DtmfReceived(Me, tone.ToString())
    End Sub

    Private Sub OnDtmfToneString(tone As String)
        RaiseEvent DtmfReceived(Me, tone)
    End Sub

    ''' <summary>
    ''' The duration is dropped; only the tone reaches DtmfReceived.
    ''' </summary>
    Private Sub OnDtmfToneByteDuration(tone As Byte, duration As Integer)
        RaiseEvent DtmfReceived(Me, MapDtmfTone(tone))
    End Sub

    Private Sub OnDtmfToneByteTimeSpan(tone As Byte, duration As TimeSpan)
        RaiseEvent DtmfReceived(Me, MapDtmfTone(tone))
    End Sub

    ''' <summary>
    ''' Looks the code up in the same list MapDtmfByte uses: 10 gives "*", 11 "#", 15 "D"; 16 and
    ''' above fall back to decimal text, so 16 gives "16".
    ''' </summary>
    Private Function MapDtmfTone(tone As Byte) As String
        Dim toneList = "0123456789*#ABCD"
        If tone < toneList.Length Then
            Return toneList(tone).ToString()
        End If
        Return tone.ToString()
    End Function

    ''' <summary>
    ''' Every request first raises a status naming its method and source. OPTIONS gets 200 OK at
    ''' once; CANCEL, BYE and NOTIFY go to their handlers, and other methods get nothing more from
    ''' this handler.
    ''' </summary>
    Private Async Function OnSipTransportRequestReceived(localSipEndPoint As SIPEndPoint, remoteEndPoint As SIPEndPoint, sipRequest As SIPRequest) As Task
        If sipRequest Is Nothing Then Return
        RaiseEvent CallStatusChanged(Me, $"SIP {sipRequest.Method} from {remoteEndPoint}")

        If sipRequest.Method = SIPMethodsEnum.OPTIONS Then
            Dim okResponse = SIPResponse.GetResponse(sipRequest, SIPResponseStatusCodesEnum.Ok, Nothing)
            If _sipTransport IsNot Nothing Then
                Await _sipTransport.SendResponseAsync(okResponse)
            End If
            Return
        End If

        If sipRequest.Method = SIPMethodsEnum.CANCEL Then
            Await HandleIncomingCancelAsync(sipRequest)
            Return
        End If

        If sipRequest.Method = SIPMethodsEnum.BYE Then
            Await HandleIncomingByeAsync(sipRequest)
            Return
        End If

        If sipRequest.Method = SIPMethodsEnum.NOTIFY Then
            Await HandleIncomingNotifyAsync(sipRequest)
            Return
        End If
    End Function

    ''' <summary>
    ''' Acts only while a call rings: the CANCEL gets 200 OK, then the stored INVITE gets 487
    ''' Request Terminated, as SIP requires for a cancelled INVITE. The Finally ends the call
    ''' unlogged even when a send fails. Without a ringing call or a transport it returns without
    ''' replying.
    ''' </summary>
    Private Async Function HandleIncomingCancelAsync(sipRequest As SIPRequest) As Task
        If _pendingIncomingRequest Is Nothing OrElse _sipTransport Is Nothing Then Return
        Try
            Dim okResponse = SIPResponse.GetResponse(sipRequest, SIPResponseStatusCodesEnum.Ok, Nothing)
            Await _sipTransport.SendResponseAsync(okResponse)
            Dim terminatedResponse = SIPResponse.GetResponse(_pendingIncomingRequest, SIPResponseStatusCodesEnum.RequestTerminated, Nothing)
            Await _sipTransport.SendResponseAsync(terminatedResponse)
            RaiseEvent CallStatusChanged(Me, "Incoming call cancelled")
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"Incoming cancel failed: {ex.Message}")
        Finally
            StopIncomingRingTimeout()
            StopIncomingCancelMonitor()
            FinalizeCurrentCall("Call cancelled", False)
            RaiseEvent PhoneStatusChanged(Me, "Phone ready")
        End Try
    End Function

    ''' <summary>
    ''' Also acts only while a call rings; once a call is answered, _pendingIncomingRequest is
    ''' Nothing and a BYE is not answered here. The BYE gets 200 OK and the call ends unlogged.
    ''' </summary>
    Private Async Function HandleIncomingByeAsync(sipRequest As SIPRequest) As Task
        If _pendingIncomingRequest Is Nothing OrElse _sipTransport Is Nothing Then Return
        Try
            Dim okResponse = SIPResponse.GetResponse(sipRequest, SIPResponseStatusCodesEnum.Ok, Nothing)
            Await _sipTransport.SendResponseAsync(okResponse)
            RaiseEvent CallStatusChanged(Me, "Incoming call hung up")
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"Incoming hangup failed: {ex.Message}")
        Finally
            StopIncomingRingTimeout()
            StopIncomingCancelMonitor()
            FinalizeCurrentCall("Call hung up", False)
            RaiseEvent PhoneStatusChanged(Me, "Phone ready")
        End Try
    End Function

    ''' <summary>
    ''' Guards run in order: disabled reports a status, no ringing call or no primary agent returns
    ''' silently, and a paused phone turns the answer into a rejection. On success the call's
    ''' StartTime becomes answer time and recording starts under the caller's number; on refusal the
    ''' record is dropped unlogged. The Finally clears the ringing fields whatever happens, so
    ''' HasPendingIncomingCall turns False.
    ''' </summary>
    Public Async Function AnswerIncomingAsync() As Task
        If Not _isEnabled Then
            RaiseEvent CallStatusChanged(Me, "Phone disabled")
            Return
        End If
        If _pendingIncomingUas Is Nothing OrElse _userAgent Is Nothing Then Return
        If _isPaused Then
            Await RejectIncomingAsync()
            Return
        End If

        Try
            _mediaSession = CreateConfiguredMediaSession()
            _activeUserAgent = _userAgent

            RaiseEvent CallStatusChanged(Me, "Answering incoming call...")
            ' The timers are stopped before the awaited answer; left running, a timeout or poll
            ' could finalize the call in the middle of answering it.
            StopIncomingRingTimeout()
            StopIncomingCancelMonitor()
            Dim accepted = Await _userAgent.Answer(_pendingIncomingUas, _mediaSession)
            If Not accepted Then
                RaiseEvent CallStatusChanged(Me, "Incoming call answer failed")
                _currentCall = Nothing
            Else
                _currentCall.StartTime = DateTime.Now
                _recordingManager.Start(BuildRecordingName(_currentCall.PhoneNumber))
                RaiseEvent PhoneStatusChanged(Me, "Call connected")
            End If
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"Answer incoming failed: {ex.Message}")
        Finally
            _pendingIncomingUas = Nothing
            _pendingIncomingRequest = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Refuses the ringing call with 486 Busy Here and, in Finally, ends it unlogged even when the
    ''' send fails; with nothing ringing or no transport it does nothing.
    ''' </summary>
    Public Async Function RejectIncomingAsync() As Task
        If _pendingIncomingRequest Is Nothing OrElse _sipTransport Is Nothing Then Return
        Try
            Dim busyResponse = SIPResponse.GetResponse(_pendingIncomingRequest, SIPResponseStatusCodesEnum.BusyHere, Nothing)
            Await _sipTransport.SendResponseAsync(busyResponse)
            RaiseEvent CallStatusChanged(Me, "Incoming call rejected")
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"Reject incoming failed: {ex.Message}")
        Finally
            StopIncomingRingTimeout()
            StopIncomingCancelMonitor()
            FinalizeCurrentCall("Incoming call rejected", False)
            RaiseEvent PhoneStatusChanged(Me, "Phone ready")
        End Try
    End Function

    ''' <summary>
    ''' The call is logged and cleared before transferring, and the blind transfer alone brings the
    ''' caller to the extension; the phone is then ready. A refused transfer is reported.
    ''' </summary>
    Public Async Function TransferAsync(extensionNumber As String) As Task
        If Not _isEnabled Then
            RaiseEvent CallStatusChanged(Me, "Phone disabled")
            Return
        End If

        If _currentCall Is Nothing Then
            RaiseEvent CallStatusChanged(Me, "هیچ تماسی فعال برای انتقال نیست")
            Return
        End If

        Try
            ' Unlike TransferBlindAsync, this neither checks pause nor answers a ringing call
            ' first.
            _currentCall.EndTime = DateTime.Now
            _currentCall.DurationSeconds = CInt((_currentCall.EndTime.Value - _currentCall.StartTime).TotalSeconds)
            _currentCall.RecordingPath = _recordingManager.StopRecording()
            _logger.LogCall(_currentCall)
            RaiseEvent CallLogged(Me, _currentCall)
            ' The record is cleared before the transfer, so a hang-up event after it finds no
            ' record and raises only CallEnded, and a failed transfer leaves no current call.
            _currentCall = Nothing
            RaiseEvent CallStatusChanged(Me, $"در حال انتقال به داخلی {extensionNumber}")

            Await BlindTransferToAsync(extensionNumber)
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"خطا در انتقال: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Blind-transfers the active call to the extension and awaits the outcome: 'Phone ready' once
    ''' it succeeds, a "Transfer failed" status when the far end refuses it.
    ''' </summary>
    Private Async Function BlindTransferToAsync(extensionNumber As String) As Task
        ' Targets extension@server with the configured transport, waits up to 30 seconds for the
        ' result, and lets exceptions reach the caller's Catch.
        Dim targetUri = BuildSipUri($"sip:{extensionNumber}@{_settings.SipServerIp}")

        Dim transferred = Await GetActiveUserAgent().BlindTransfer(targetUri, TimeSpan.FromSeconds(30), CancellationToken.None, Nothing, Nothing, Nothing)
        If Not transferred Then
            RaiseEvent CallStatusChanged(Me, $"Transfer failed: {extensionNumber}")
            Return
        End If

        RaiseEvent PhoneStatusChanged(Me, "Phone ready")
    End Function

    ''' <summary>
    ''' Checks run in order: disabled, paused, then a ringing call is answered first so it can be
    ''' transferred; if that answer fails, _currentCall is Nothing and "No active call to transfer"
    ''' is reported.
    ''' </summary>
    Public Async Function TransferBlindAsync(extensionNumber As String) As Task
        If Not _isEnabled Then
            RaiseEvent CallStatusChanged(Me, "Phone disabled")
            Return
        End If
        If _isPaused Then
            RaiseEvent CallStatusChanged(Me, "Phone paused")
            Return
        End If

        If _pendingIncomingUas IsNot Nothing Then
            Await AnswerIncomingAsync()
        End If

        If _currentCall Is Nothing Then
            RaiseEvent CallStatusChanged(Me, "No active call to transfer")
            Return
        End If

        Try
            ' The call is logged as ended at transfer time, with its recording stopped, before the
            ' transfer is attempted.
            _currentCall.EndTime = DateTime.Now
            _currentCall.DurationSeconds = CInt((_currentCall.EndTime.Value - _currentCall.StartTime).TotalSeconds)
            _currentCall.RecordingPath = _recordingManager.StopRecording()
            _logger.LogCall(_currentCall)
            RaiseEvent CallLogged(Me, _currentCall)
            _currentCall = Nothing
            RaiseEvent CallStatusChanged(Me, $"Transferring to extension {extensionNumber}")

            ' The transfer's outcome is awaited, so a refused transfer is reported, not 'Phone ready'.
            Await BlindTransferToAsync(extensionNumber)
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"Transfer failed: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Plays into the current call's source; while the only call is on hold, _audioSource is
    ''' Nothing and this reports not ready.
    ''' </summary>
    Public Async Function PlayAudioFileAsync(path As String) As Task
        If _audioSource Is Nothing Then
            RaiseEvent CallStatusChanged(Me, "Audio source not ready")
            Return
        End If
        Await _audioSource.PlayAudioFileAsync(path)
    End Function

    ''' <summary>
    ''' Every NOTIFY gets 200 first. It is then acted on only while a call is ringing, and only when
    ''' it carries that call's Call-ID; other dialogs' subscriptions, such as a transferred leg's,
    ''' leave the calls alone. A terminated subscription state, or a body mentioning termination or
    ''' cancellation, ends the ringing call without logging it.
    ''' </summary>
    Private Async Function HandleIncomingNotifyAsync(sipRequest As SIPRequest) As Task
        Try
            If _sipTransport IsNot Nothing Then
                Dim okResponse = SIPResponse.GetResponse(sipRequest, SIPResponseStatusCodesEnum.Ok, Nothing)
                Await _sipTransport.SendResponseAsync(okResponse)
            End If
        Catch
        End Try

        If _pendingIncomingRequest Is Nothing OrElse sipRequest?.Header?.CallId <> _pendingIncomingRequest.Header.CallId Then
            Return
        End If

        ' A missing body or header becomes empty text, so the tests below find nothing in it.
        Dim lowerBody = If(sipRequest?.Body, String.Empty).ToLowerInvariant()
        Dim eventHeaderLower = If(sipRequest?.Header?.Event, String.Empty).ToLowerInvariant()
        Dim subStateLower As String = If(sipRequest?.Header?.SubscriptionState, String.Empty).ToLowerInvariant()
        RaiseEvent CallStatusChanged(Me, $"NOTIFY event={eventHeaderLower} state={subStateLower} bodyLen={lowerBody.Length}")

        ' The tests are substrings, so a Subscription-State such as "terminated;reason=noresource"
        ' matches as well as a bare "terminated".
        Dim shouldCancel = subStateLower.Contains("terminated") OrElse
                            lowerBody.Contains("terminated") OrElse
                            lowerBody.Contains("cancelled") OrElse
                            lowerBody.Contains("canceled")

        If shouldCancel Then
            RaiseEvent CallStatusChanged(Me, "Incoming call cancelled (notify)")
            FinalizeCurrentCall("Call cancelled", False)
            RaiseEvent PhoneStatusChanged(Me, "Phone ready")
        End If
    End Function

    ''' <summary>
    ''' Cycles through three cases by which records exist: only a current call is put on hold, only
    ''' a held call is resumed, and with both they swap. E.g. with A held and B dialed on the other
    ''' agent, toggling puts B on hold and resumes A. Hold signaling comes before pausing local
    ''' audio, and release signaling before resuming it.
    ''' </summary>
    Public Async Function ToggleHoldAsync() As Task
        If _currentCall Is Nothing AndAlso _heldCall Is Nothing Then
            Return
        End If

        If _currentCall IsNot Nothing AndAlso _heldCall Is Nothing Then
            Await SetHoldStateAsync(_activeUserAgent, _mediaSession, True)
            If _mediaSession IsNot Nothing AndAlso _mediaSession.Media IsNot Nothing Then
                If _mediaSession.Media.AudioSource IsNot Nothing Then
                    Await _mediaSession.Media.AudioSource.PauseAudio()
                End If
                If _mediaSession.Media.AudioSink IsNot Nothing Then
                    Await _mediaSession.Media.AudioSink.PauseAudioSink()
                End If
            End If

            ' The held group takes the current call's record, media, source and agent;
            ' _activeUserAgent keeps pointing at that agent until the next dial or resume changes
            ' it.
            _heldCall = _currentCall
            _heldMediaSession = _mediaSession
            _heldAudioSource = _audioSource
            _heldUserAgent = _activeUserAgent

            _currentCall = Nothing
            _mediaSession = Nothing
            _audioSource = Nothing
            _isOnHold = True
            RaiseEvent CallStatusChanged(Me, "Call on hold")
            Return
        End If

        If _currentCall Is Nothing AndAlso _heldCall IsNot Nothing Then
            ' State is restored before signaling, so SetHoldStateAsync gets the held call's own
            ' agent and media session.
            _currentCall = _heldCall
            _mediaSession = _heldMediaSession
            _audioSource = _heldAudioSource
            _activeUserAgent = _heldUserAgent

            _heldCall = Nothing
            _heldMediaSession = Nothing
            _heldAudioSource = Nothing
            _heldUserAgent = Nothing

            Await SetHoldStateAsync(_activeUserAgent, _mediaSession, False)
            If _mediaSession IsNot Nothing AndAlso _mediaSession.Media IsNot Nothing Then
                If _mediaSession.Media.AudioSource IsNot Nothing Then
                    Await _mediaSession.Media.AudioSource.ResumeAudio()
                End If
                If _mediaSession.Media.AudioSink IsNot Nothing Then
                    Await _mediaSession.Media.AudioSink.ResumeAudioSink()
                End If
            End If
            _isOnHold = False
            RaiseEvent CallStatusChanged(Me, "Hold released")
            Return
        End If

        If _currentCall IsNot Nothing AndAlso _heldCall IsNot Nothing Then
            Await SetHoldStateAsync(_activeUserAgent, _mediaSession, True)
            If _mediaSession IsNot Nothing AndAlso _mediaSession.Media IsNot Nothing Then
                If _mediaSession.Media.AudioSource IsNot Nothing Then
                    Await _mediaSession.Media.AudioSource.PauseAudio()
                End If
                If _mediaSession.Media.AudioSink IsNot Nothing Then
                    Await _mediaSession.Media.AudioSink.PauseAudioSink()
                End If
            End If

            ' The temporaries let the two groups exchange places; after the swap, the previously
            ' held call is current and gets the release signal.
            Dim temp = _currentCall
            Dim tempSession = _mediaSession
            Dim tempSource = _audioSource
            Dim tempUser = _activeUserAgent

            _currentCall = _heldCall
            _mediaSession = _heldMediaSession
            _audioSource = _heldAudioSource
            _activeUserAgent = _heldUserAgent

            _heldCall = temp
            _heldMediaSession = tempSession
            _heldAudioSource = tempSource
            _heldUserAgent = tempUser

            Await SetHoldStateAsync(_activeUserAgent, _mediaSession, False)
            If _mediaSession IsNot Nothing AndAlso _mediaSession.Media IsNot Nothing Then
                If _mediaSession.Media.AudioSource IsNot Nothing Then
                    Await _mediaSession.Media.AudioSource.ResumeAudio()
                End If
                If _mediaSession.Media.AudioSink IsNot Nothing Then
                    Await _mediaSession.Media.AudioSink.ResumeAudioSink()
                End If
            End If

            RaiseEvent CallStatusChanged(Me, "Call swapped")
        End If
    End Function

    ''' <summary>
    ''' Tries the method names for the requested direction in order and, for each, every public
    ''' overload with that name, building arguments through BuildHoldArgs. The first invocation that
    ''' completes, including an awaited returned Task, wins and reports success; an exception, from
    ''' Invoke or from the task, moves on to the next candidate. When all fail the status says
    ''' signaling is unavailable, and the caller still pauses or resumes local audio.
    ''' </summary>
    Private Async Function SetHoldStateAsync(userAgent As SIPUserAgent, mediaSession As VoIPMediaSession, hold As Boolean) As Task
        If userAgent Is Nothing Then
            Return
        End If
        Dim methodNames As String() = If(hold,
            {"PutOnHold", "Hold", "HoldCall"},
            {"TakeOffHold", "Unhold", "ResumeCall"})
        Dim rtpSession = GetRtpSession(mediaSession)
        For Each methodName In methodNames
            Dim candidates = userAgent.GetType().GetMethods().Where(Function(m) m.Name = methodName)
            For Each method In candidates
                Dim parameters = method.GetParameters()
                Dim args = BuildHoldArgs(parameters, mediaSession, rtpSession)
                If args Is Nothing Then
                    Continue For
                End If
                Try
                    Dim result = method.Invoke(userAgent, args)
                    Dim pendingTask = TryCast(result, Task)
                    If pendingTask IsNot Nothing Then
                        Await pendingTask
                    End If
                    RaiseEvent CallStatusChanged(Me, If(hold, "Hold signaled", "Hold released signaled"))
                    Return
                Catch ex As Exception
                End Try
            Next
        Next
        RaiseEvent CallStatusChanged(Me, "Hold signaling unavailable")
    End Function

    ''' <summary>
    ''' Polls _isRegistered every 200 ms and counts only the delays, so 1000 ms allows five checks
    ''' plus a final read; a timeout of zero or less returns the current flag at once.
    ''' </summary>
    Public Async Function WaitForRegistrationAsync(timeoutMs As Integer) As Task(Of Boolean)
        Dim elapsed = 0
        While elapsed < timeoutMs
            If _isRegistered Then
                Return True
            End If
            Await Task.Delay(200)
            elapsed += 200
        End While
        Return _isRegistered
    End Function

    ''' <summary>
    ''' Guards in order: disabled, paused, a ringing call (answered instead of dialing), missing
    ''' settings, an existing current call, and no registration. A held call does not block dialing,
    ''' since it is not in _currentCall.
    ''' </summary>
    Public Async Function DialAsync(number As String) As Task
        If Not _isEnabled Then
            RaiseEvent CallStatusChanged(Me, "Phone disabled")
            Return
        End If
        If _isPaused Then
            RaiseEvent CallStatusChanged(Me, "Phone paused")
            Return
        End If
        If _pendingIncomingUas IsNot Nothing Then
            Await AnswerIncomingAsync()
            Return
        End If
        If _settings Is Nothing Then
            RaiseEvent CallStatusChanged(Me, "ابتدا تنظیمات SIP را تکمیل کنید")
            Return
        End If
        If _currentCall IsNot Nothing Then
            RaiseEvent CallStatusChanged(Me, "تماس قبلی هنوز فعال است")
            Return
        End If
        If Not _isRegistered Then
            RaiseEvent CallStatusChanged(Me, "ابتدا با سرور SIP ثبت‌نام شوید")
            Return
        End If
        Try
            ' With a call on hold, the new dial goes out on the agent that does not carry it: the
            ' secondary one, or the primary one once a swap has left the held call on the
            ' secondary. The held dialog then stays on its own agent, and HandleCallFailed and
            ' HandleCallHungup can tell the two legs apart.
            Dim targetUserAgent = If(_heldCall IsNot Nothing AndAlso _heldUserAgent IsNot _secondaryUserAgent, EnsureSecondaryUserAgent(), _userAgent)
            ' The agent becomes active before the call starts, so answer, failure and hang-up
            ' callbacks for the new leg are routed against the right active agent.
            _activeUserAgent = targetUserAgent
            _currentCall = New CallRecord() With {
                .PhoneNumber = number,
                .Direction = "Outgoing",
                .ExtensionNumber = _settings.SipUsername,
                .StartTime = DateTime.Now
            }
            ' Recording starts at dial time, before the call is answered or even connected.
            _recordingManager.Start(BuildRecordingName(number))
            RaiseEvent CallStatusChanged(Me, $"در حال تماس با {number}...")
            RaiseEvent PhoneStatusChanged(Me, $"تماس خروجی با {number}")
            Dim success = Await InitiateSipCallAsync(number, targetUserAgent)
            ' A failed or refused call is finalized without logging, and CallEnded is raised.
            If Not success Then
                RaiseEvent CallStatusChanged(Me, "تماس برقرار نشد")
                _recordingManager.StopRecording()
                FinalizeCurrentCall("Call failed", False)
            End If
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"خطا در تماس: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Sends each character of digits as its own tone, in order; for each, the names are tried in
    ''' turn with every overload of that name, and the first invocation that completes ends the
    ''' search. A status per tone reports success or failure, so "12#" gives three statuses. A blank
    ''' string does nothing; with no current call a status is raised instead.
    ''' </summary>
    Public Async Function SendDtmfAsync(digits As String) As Task
        If String.IsNullOrWhiteSpace(digits) Then
            Return
        End If
        If _currentCall Is Nothing Then
            RaiseEvent CallStatusChanged(Me, "No active call for DTMF")
            Return
        End If
        Dim activeUserAgent = GetActiveUserAgent()
        If activeUserAgent Is Nothing Then
            RaiseEvent CallStatusChanged(Me, "No active user agent for DTMF")
            Return
        End If
        For Each tone In digits
            Dim sent = False
            For Each methodName In {"SendDtmf", "SendDTMF", "SendDtmfTone"}
                For Each method In activeUserAgent.GetType().GetMethods().Where(Function(m) m.Name = methodName)
                    Dim parameters = method.GetParameters()
                    Dim args = BuildDtmfArgs(parameters, tone)
                    If args Is Nothing Then
                        Continue For
                    End If
                    Try
                        Dim result = method.Invoke(activeUserAgent, args)
                        Dim pendingTask = TryCast(result, Task)
                        If pendingTask IsNot Nothing Then
                            Await pendingTask
                        End If
                        sent = True
                        Exit For
                    Catch
                    End Try
                Next
                If sent Then
                    Exit For
                End If
            Next
            If Not sent Then
                RaiseEvent CallStatusChanged(Me, $"DTMF send failed for {tone}")
            Else
                RaiseEvent CallStatusChanged(Me, $"DTMF sent: {tone}")
            End If
        Next
    End Function

    ''' <summary>
    ''' Creates the call's media session, replacing _mediaSession; a held call's session is kept in
    ''' _heldMediaSession. The target is number@server with the configured transport, and the
    ''' credentials are passed for authentication. An exception is reported and turned into False,
    ''' so DialAsync finalizes the call.
    ''' </summary>
    Private Async Function InitiateSipCallAsync(number As String, userAgent As SIPUserAgent) As Task(Of Boolean)
        _mediaSession = CreateConfiguredMediaSession()
        Dim targetUri = BuildSipUri($"sip:{number}@{_settings.SipServerIp}").ToString()
        Try
            Return Await userAgent.Call(targetUri, _settings.SipUsername, _settings.SipPassword, _mediaSession, 60)
        Catch ex As Exception
            RaiseEvent CallStatusChanged(Me, $"خطا در تماس: {ex.Message}")
            Return False
        End Try
    End Function

End Class
