Imports VelroTo.SIP
Imports VelroTo.Common
Imports VelroTo.Common.Settings

''' <summary>
''' Connects one device call (ISession) to a SIP handset leg, in either direction, and tracks
''' whether the handset is reachable from its SIP registration. The registration is saved to the
''' handset ini file so that it survives a restart until it expires.
''' </summary>
Public Class AudioDeviceHandset : Inherits AudioDevice

    ''' <summary>
    ''' Used to pick the best-fit codec from an SDP body or the remote audio details, and to build
    ''' the SDP bodies sent to the handset.
    ''' </summary>
    Private _AudioControl As AudioControl

    ''' <summary>
    ''' The SIP client passed to the constructor; it sends INVITE, accept, CANCEL, refuse and BYE to
    ''' the handset, and CleanUp closes it.
    ''' </summary>
    Private _HandsetSip As SIPClient

    ''' <summary>
    ''' Holds the handset endpoint as SipProxy and the local contact endpoint; SipProxy is the host
    ''' part of every outgoing INVITE and is replaced on each accepted REGISTER.
    ''' </summary>
    Private _Auth As SIPAuthenticationDetails

    ''' <summary>
    ''' Expiry of the current registration; restored from the ini file, reset on each REGISTER, and
    ''' checked by the timer.
    ''' </summary>
    Private registeredExpires As DateTime

    ''' <summary>
    ''' The SIP leg to the handset, set either by Invite in StartAudio or by OnSessionCreated, and
    ''' cleared when that leg is cancelled or ends.
    ''' </summary>
    Private WithEvents _HandsetSession As SIPSession

    ''' <summary>
    ''' The single device call paired with the handset, set in StartAudio and cleared by StopAudio
    ''' or by its own cancel or end events.
    ''' </summary>
    Private WithEvents _DeviceSession As ISession

    ' Handset "SIP" settings
    Private ReadOnly _HandsetIniFile As String

    Private ReadOnly _HandsetUsername As String

    Private ReadOnly _handsetDomain As String

    ''' <summary>
    ''' With the defaults this is "handset@" followed by the machine name.
    ''' </summary>
    Private ReadOnly _HandsetUser As String

    Private ReadOnly _HandsetLocalPort As Integer

    ''' <summary>
    ''' When set, this replaces the address but keeps the port of the audio endpoint reported once
    ''' the handset leg is established.
    ''' </summary>
    Private ReadOnly _HandsetExternalIp As Net.IPAddress

    ' End of SIP settings

    Private WithEvents timerExpired As New Timers.Timer(10000)

    ''' <summary>
    ''' The codec list passed to every best-fit codec lookup.
    ''' </summary>
    Private _SupportedCodecs As List(Of CodecDefinition.Codecs)

    ''' <summary>
    ''' Reads the handset ini settings, restores a saved registration if it has not yet expired, and
    ''' starts the expiry timer; localIp must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal sipClient As SIPClient, ByVal audioControl As AudioControl, ByVal localIp As System.Net.IPAddress, ByVal handsetIniFile As String, supportedCodecs As List(Of CodecDefinition.Codecs))

        _AudioControl = audioControl
        _SupportedCodecs = supportedCodecs


        ' load settings

        Dim SIP_FromDomain As String = Nothing
        Dim handsetExternalIp As String
        Dim localEndPoint As Net.IPEndPoint
        Dim remoteEndPoint As Net.IPEndPoint = Nothing

        If [String].IsNullOrEmpty(SIP_FromDomain) Then
            SIP_FromDomain = localIp.ToString
        End If


        ' When the SIP switch talks to the "SIP Softphone" the values in this section are not used.
        ' usernames and passwords are sent in the INVITE. In other scenarios there may be a registration required for which is based the username
        ' and password in soloDevices.ini (this file should not be visible on the filesystem as it can be used to
        ' determine the passwords, which are in plaintext). This file is loaded by utility.LoadAudioDevices().

        _HandsetIniFile = handsetIniFile

        _HandsetUsername = IniFile.GetIniSetting(handsetIniFile, "handset", "username", "handset")

        _handsetDomain = IniFile.GetIniSetting(handsetIniFile, "handset", "domain", My.Computer.Name)

        _HandsetUser = _HandsetUsername & "@" & _handsetDomain

        _HandsetLocalPort = IniFile.GetIniSetting(handsetIniFile, "handset", "localport", 5060)
        localEndPoint = New Net.IPEndPoint(Net.IPAddress.Parse(SIP_FromDomain), _HandsetLocalPort)

        ' An empty value leaves _HandsetExternalIp as Nothing, so the advertised endpoints are not
        ' rewritten.
        handsetExternalIp = IniFile.GetIniSetting(handsetIniFile, "handset", "externalIp", "")
        If Not String.IsNullOrEmpty(handsetExternalIp) Then
            _HandsetExternalIp = System.Net.IPAddress.Parse(handsetExternalIp)
        End If

        Dim strExpires As String = IniFile.GetIniSetting(handsetIniFile, "handset", "registeredExpires", "")

        ' The saved expiry must match the exact format that OnRegisterRequest writes; an empty or
        ' differently formatted value leaves the handset unavailable and remoteEndPoint Nothing.
        If DateTime.TryParseExact(strExpires, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, registeredExpires) Then
            ' While the saved registration is still valid, the handset endpoint is rebuilt from
            ' the saved address and port, so a call can reach the handset before it registers
            ' again.
            If registeredExpires > Now Then
                Dim remoteAddress As String = IniFile.GetIniSetting(handsetIniFile, "handset", "registeredAddress", "")
                Dim remotePort As Integer = VelroTo.Common.Settings.IniFile.GetIniSetting(handsetIniFile, "handset", "registeredport", 5060)
                If Not String.IsNullOrEmpty(remoteAddress) Then
                    ' Only the first address returned by the DNS lookup is used.
                    Dim IPAddresses As Net.IPAddress() = System.Net.Dns.GetHostAddresses(remoteAddress)
                    remoteEndPoint = New Net.IPEndPoint(IPAddresses(0), remotePort)
                Else
                    OnAvailableChange(False)
                End If
            Else
                OnAvailableChange(False)
            End If
        Else
            OnAvailableChange(False)
        End If

        _HandsetSip = sipClient
        ' remoteEndPoint may be Nothing here if no valid registration was restored; the next
        ' accepted REGISTER replaces the proxy.
        _Auth = New SIPAuthenticationDetails("Solo", "solo", "solo", IniFile.GetIniSetting(handsetIniFile, "handset", "password", "password"), My.Computer.Name, remoteEndPoint, localEndPoint)

        ' set auto-answer to 0 seconds (immediate)
        If IniFile.GetIniSetting(handsetIniFile, "handset", "AutoAnswer", "1") = "1" Then
            _Auth.AutoAnswerSeconds = 0
        End If

        ' The 10000 ms interval means that a lapsed registration is noticed within about ten
        ' seconds.
        timerExpired.Start()

    End Sub

    ''' <summary>
    ''' Pairs a device call with the handset: it invites the handset when no handset leg exists, or
    ''' accepts a leg the handset started. A repeat call with the same session is ignored. A
    ''' different call while one is held throws, and the catch below logs it instead of passing it
    ''' to the caller.
    ''' </summary>
    Public Overrides Sub StartAudio(ByVal phonecall As ISession)

        Try

            If _DeviceSession IsNot Nothing Then

                ' Already connected call to this Handset
                If _DeviceSession Is phonecall Then
                    Log.General.WriteVerbose("{0} - ignoring StartAudio for already established call", Me.ToString)
                    Return
                End If

                ' Handset is busy with another call
                Throw New InvalidOperationException("The handset already has a call")
            Else
                ' set the 1-to-1 relationship between the solo phonecall and the handset
                ' _HandsetSession is set when an incoming call triggers OnSessionCreated()
                Me._DeviceSession = phonecall
            End If

            Dim codecDef As CodecDefinition
            ' No handset leg yet, so this is an outgoing call to the handset, offering the
            ' connection endpoint of the codec that best fits the device call's remote audio.
            If _HandsetSession Is Nothing Then
                codecDef = _AudioControl.GetBestFitCodecDefinition(Me._DeviceSession.RemoteAudioDetails, _SupportedCodecs)
                ' The target is username@SipProxy, and SipProxy is the contact endpoint from the
                ' last accepted registration.
                Me._HandsetSession = Me._HandsetSip.Invite(Me._Auth, [String].Format("{0}@{1}", _HandsetUsername, _Auth.SipProxy), "application/sdp", _AudioControl.GetSDPBody(codecDef.ConnectionEndpoint, CodecDefinition.SessionDirection.sendrecv, _AudioControl.DefaultCodec), "", 0, "")
                If _HandsetSession Is Nothing Then
                    ' invite failed (probably because handset isn't available)
                    Log.General.WriteWarning("{0} - failed to call handset", Me.ToString)
                End If
            ElseIf _HandsetSession.Direction = SIPSession.requestDirection.received Then
                ' The handset called in - accept its session, set by OnSessionCreated()
                codecDef = _AudioControl.GetBestFitCodecDefinition(Me._DeviceSession.RemoteAudioDetails, _SupportedCodecs)
                ' The handset dialled first (see OnSessionCreated), so its pending session is
                ' answered with an SDP built the same way as for an outgoing call.
                Me._HandsetSip.Accept(Me._Auth, _HandsetSession, "application/sdp", _AudioControl.GetSDPBody(codecDef.ConnectionEndpoint, CodecDefinition.SessionDirection.sendrecv, _AudioControl.DefaultCodec))
            End If

        Catch ex As Exception
            Log.General.WriteError("{0} - StartAudio - {1}", Me.ToString, ex.ToString)
        End Try

    End Sub

    Public Overrides Sub StartRecordingManual()
        Return
    End Sub

    ''' <summary>
    ''' Does nothing; the pairing is made in StartAudio.
    ''' </summary>
    Public Overrides Sub AssociateCall(ByVal phonecall As ISession)

    End Sub

    ''' <summary>
    ''' Returns True only when the held device call has the given guid; otherwise it returns
    ''' Nothing, which converts to False for a Boolean.
    ''' </summary>
    Public Overrides Function HasCall(ByVal phonecallGuid As System.Guid) As Boolean

        If _DeviceSession IsNot Nothing Then
            If _DeviceSession.PhonecallSessionGuid = phonecallGuid Then
                Return True
            End If
        End If

        Return Nothing

    End Function

    Public ReadOnly Property UserName() As String
        Get
            Return _HandsetUsername
        End Get
    End Property

    ''' <summary>
    ''' _DeviceSession is cleared first, so the handset's SessionEnded handler finds no device call
    ''' and does not raise OnHangup back at the caller. The guid argument is not checked, and the
    ''' hangup runs on a thread-pool thread.
    ''' </summary>
    Public Overrides Sub StopAudio(ByVal phonecallGuid As Guid)
        Try


            Me._DeviceSession = Nothing

            If _HandsetSession IsNot Nothing Then
                ' Hangup - this is started from a Solo Device Session
                ' cool - no problems. OnBye() should be triggered in the next few moments
                Threading.ThreadPool.QueueUserWorkItem(AddressOf HangupHandset)
                System.Threading.Thread.Sleep(100)
            End If

        Catch ex As Exception
            Log.General.WriteError("{0} - StopAudio - {1}", Me.ToString, ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Hangs up the handset leg on the calling thread before the base class handles the failure.
    ''' </summary>
    Public Overrides Sub DialFailed(ByVal e As System.EventArgs)

        If Me._HandsetSession IsNot Nothing Then
            ' hangup phone if dial failed
            HangupHandset(Nothing)
        End If
        MyBase.DialFailed(e)

    End Sub

    ''' <summary>
    ''' Accepts an incoming handset INVITE only when the best-fit codec for its SDP is G.711 a-law
    ''' or u-law; any other result is rejected.
    ''' </summary>
    Public Sub OnOffering(ByVal e As OfferingEventArgs)

        Dim codecDef As CodecDefinition = _AudioControl.GetBestFitCodecDefinition(e.Request.Body, _SupportedCodecs)
        Select Case codecDef.Codec
            Case CodecDefinition.Codecs.G711aLaw, CodecDefinition.Codecs.G711uLaw
                e.Accept = OfferingEventArgs.AcceptType.AcceptCall
            Case Else
                e.Accept = OfferingEventArgs.AcceptType.RejectCall
        End Select

    End Sub

    ''' <summary>
    ''' Only a REGISTER whose contact user name matches the configured user name (ignoring case,
    ''' invariant culture) is answered; any other is logged, and e.Result is left unchanged.
    ''' </summary>
    Public Sub OnRegisterRequest(ByVal e As RegisteringEventArgs)

        Try

            If [String].Equals(e.Contact.UserName, Me._HandsetUsername, StringComparison.InvariantCultureIgnoreCase) Then

                ' workaround for bug that SIP switch only listens on port 5060 not (for example) port 5067.
                ' only relevant for VPN tunnelled devices where the VPN tchannel encapsulation replaces contact port with "5060"
                ' beware - could break non tunnelled VPN handsets
                _Auth.SipProxy = New Net.IPEndPoint(SIPClient.GetIp4(e.Contact.Address), e.Contact.Port)

                ' The contact address and port are saved, so that the constructor can restore them
                ' after a restart within the expiry time.
                IniFile.SaveIniSetting(_HandsetIniFile, "handset", "registeredAddress", e.Contact.Address)
                IniFile.SaveIniSetting(_HandsetIniFile, "handset", "registeredPort", CStr(e.Contact.Port))
                ' Expires is in seconds, so "3600" gives an expiry one hour from now and a missing
                ' value gives 30 seconds; a value that is not numeric makes CInt throw, and the
                ' catch below logs it.
                If (Not String.IsNullOrEmpty(e.Expires)) Then
                    registeredExpires = Now.AddSeconds(CInt(e.Expires))
                Else
                    registeredExpires = Now.AddSeconds(30)
                End If
                ' Written in the same format that the constructor parses.
                IniFile.SaveIniSetting(_HandsetIniFile, "handset", "registeredExpires", Format(registeredExpires, "yyyy-MM-dd HH:mm:ss"))
                e.Result = 200
                OnAvailableChange(True)
                Log.General.WriteLine("Handset registered - {0}@{1}:{2} - Expires {3:G}", e.Contact.UserName, e.Contact.Address, e.Contact.Port, registeredExpires)
            Else
                Log.General.WriteWarning("Handset device attempted to register invalid username ({0}<>{1})", e.Contact.UserName, Me._HandsetUsername)
            End If

        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Any new SIP session becomes the handset leg. With no device call held, the handset is
    ''' calling out, so OnDial is raised with the number taken from the dialog's local recipient;
    ''' StartAudio then accepts the leg.
    ''' </summary>
    Public Sub OnSessionCreated(ByVal e As VelroTo.SIP.SessionEventArgs)
        Me._HandsetSession = e.Session

        ' incoming call
        If _DeviceSession Is Nothing Then
            OnDial(Me.GetCli(e.Session.Dialogs(0).LocalRecipient))
        End If
    End Sub

    ''' <summary>
    ''' For example, the display name "1234@host" gives "1234". The display name "Reception" is not
    ''' numeric, so the URI user info is used instead, minus any trailing "@", even if that is not
    ''' numeric either.
    ''' </summary>
    Public Shared Function GetCli(ByVal contact As SIPContactHeader) As String
        ' Carefully retrieve the username (CLI) from the contact's display name, falling back to the user info of its uri.
        ' Handset usernames are the domain.username from the ini, not the telephone number
        Dim i As Integer
        Dim cli As String
        i = contact.DisplayName.IndexOf("@"c)
        If i >= 0 Then
            cli = contact.DisplayName.Substring(0, i)
        Else
            cli = contact.DisplayName
        End If
        If Not IsNumeric(cli) Then
            cli = contact.Uri.UserInfo.TrimEnd("@"c)
        End If
        Return cli

    End Function
    ''' <summary>
    ''' Stops the timer, hangs up any handset leg on the current thread, then closes the SIP client
    ''' that was passed to the constructor.
    ''' </summary>
    Private Sub CleanUp()

        timerExpired.Stop()

        If Me._HandsetSip IsNot Nothing Then
            If Me._HandsetSession IsNot Nothing Then

                HangupHandset(Nothing)
            End If
            Me._HandsetSip.Close()
        End If

    End Sub

    ''' <summary>
    ''' Cleanup runs only on an explicit dispose, not from a finalizer.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing Then
            CleanUp()
        End If
        MyBase.Dispose(disposing)

    End Sub

    Public Overrides Function ToString() As String
        Return "SIP Handset"
    End Function

    ''' <summary>
    ''' A cancelled device call hangs up the handset at once, on the event's own thread.
    ''' </summary>
    Private Sub _DeviceSession_SessionCancelled(ByVal sender As Object, ByVal e As EventArgs) Handles _DeviceSession.SessionCancelled
        Me._DeviceSession = Nothing
        If _HandsetSession IsNot Nothing Then
            ' Hangup Handset
            HangupHandset(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the cancel case, the hangup is queued on the thread pool.
    ''' </summary>
    Private Sub _DeviceSession_SessionEnded(ByVal sender As Object, ByVal e As EventArgs) Handles _DeviceSession.SessionEnded
        Me._DeviceSession = Nothing
        If _HandsetSession IsNot Nothing Then
            ' Success - Hangup
            Threading.ThreadPool.QueueUserWorkItem(AddressOf HangupHandset)
        End If
    End Sub

    ''' <summary>
    ''' Clearing _HandsetSession first stops any later hangup from acting on this leg;
    ''' _DeviceSession is left for its own events or StopAudio to clear.
    ''' </summary>
    Private Sub _HandsetSession_SessionCancelled(ByVal sender As Object, ByVal e As EventArgs) Handles _HandsetSession.SessionCancelled
        Me._HandsetSession = Nothing
        If _DeviceSession IsNot Nothing Then
            OnHangup(Me._DeviceSession)
        End If

    End Sub

    Private Sub _HandsetSession_SessionEnded(ByVal sender As Object, ByVal e As EventArgs) Handles _HandsetSession.SessionEnded
        Me._HandsetSession = Nothing
        If _DeviceSession IsNot Nothing Then
            OnHangup(Me._DeviceSession)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the action from the state of the first dialog: an early outgoing call is sent
    ''' CANCEL, an early incoming call is refused, an established call gets BYE, and any other state
    ''' does nothing. The unused state parameter lets it be queued as a WaitCallback.
    ''' </summary>
    Private Sub HangupHandset(ByVal state As Object)

        Try
            Log.General.WriteLine("Hangup handset")
            Select Case _HandsetSession.Dialogs(0).State
                Case SIPDialog.DialogState.early
                    If _HandsetSession.Direction = SIPSession.requestDirection.sent Then
                        Me._HandsetSip.Cancel(Me._Auth, _HandsetSession)
                    Else
                        Me._HandsetSip.Refuse(Me._Auth, _HandsetSession)
                    End If
                Case SIPDialog.DialogState.Established
                    If _HandsetSession IsNot Nothing Then
                        Me._HandsetSip.Bye(Me._Auth, _HandsetSession)
                    End If
                Case Else
                    Return
            End Select
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try

    End Sub

    Public ReadOnly Property HandsetSession As SIPSession
        Get
            Return Me._HandsetSession
        End Get

    End Property

    ''' <summary>
    ''' Reports the media endpoint of the codec that best fits the handset's SDP, with the address
    ''' swapped for ExternalIp when one is configured; the same endpoint is passed for both
    ''' arguments.
    ''' </summary>
    Private Sub _HandsetSession_SessionEstablished(ByVal sender As Object, ByVal e As VelroTo.SIP.SessionEventArgs) Handles _HandsetSession.SessionEstablished

        Dim codecDef As CodecDefinition = _AudioControl.GetBestFitCodecDefinition(e.Session.RemoteSDPBody, _SupportedCodecs)

        ' local ipaddress = media server
        ' remote ipaddress = the gateway facing the PSTN interface

        Dim handsetEndpoint As System.Net.IPEndPoint = Nothing
        If Not Me.ExternalIp Is Nothing Then
            handsetEndpoint = New System.Net.IPEndPoint(Me.ExternalIp, codecDef.ConnectionEndpoint.Port)
        Else
            handsetEndpoint = codecDef.ConnectionEndpoint
        End If

        MyBase.OnLocalAudioEndpointChanged(handsetEndpoint, handsetEndpoint)

    End Sub

    ''' <summary>
    ''' The Available check means that each lapse is logged and reported only once; for example,
    ''' after a REGISTER with Expires 60, the first tick after 60 seconds marks the handset
    ''' unavailable.
    ''' </summary>
    Private Sub timerExpired_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timerExpired.Elapsed
        If registeredExpires < Now AndAlso Available = True Then
            Log.General.WriteLine("Handset registeration expired")
            OnAvailableChange(False)
        End If

    End Sub
    ''' <summary>
    ''' Always returns False, and the setter discards the value.
    ''' </summary>
    Public Overrides Property OutputDebugAudio() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' The port of the local contact endpoint built in the constructor from the localport setting.
    ''' </summary>
    Public ReadOnly Property LocalPort() As Integer
        Get
            Return _Auth.ContactEndpoint.Port
        End Get
    End Property

    Public ReadOnly Property ExternalIp() As System.Net.IPAddress
        Get
            Return Me._HandsetExternalIp
        End Get
    End Property

    Public ReadOnly Property SupportedCodec() As List(Of CodecDefinition.Codecs)
        Get
            Return Me._SupportedCodecs
        End Get
    End Property

    ''' <summary>
    ''' A handset has no local sound card, so there is no card name and the channel is 0.
    ''' </summary>
    Public Overrides ReadOnly Property PlaybackSoundCard() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property PlaybackSoundCardChannel() As Integer
        Get
            Return 0
        End Get
    End Property
End Class
