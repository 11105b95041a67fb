Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports VelroTo.Common

''' <summary>
''' The SIP user agent on one local UDP port. It sends requests for the account each call passes
''' (answering digest challenges), keeps the sessions and dialogs of its calls, and answers the
''' requests it receives: INVITE (offered through Offering), re-INVITE, ACK, BYE, CANCEL,
''' REGISTER (through RegisterRequest), NOTIFY and INFO.
''' </summary>
Public Class SIPClient

    ''' <summary>
    ''' Shared by every SIPClient instance. This class writes INFO bodies and request-handling
    ''' errors to Log.
    ''' </summary>
    Public Shared Log As New SwitchLog("SIP", "SIP", TraceLevel.Info, VelroTo.Common.Log.Instance)
    Public Shared SDPLog As New SwitchLog("SDP", "SDP", TraceLevel.Info, VelroTo.Common.Log.Instance)

    ''' <summary>An INVITE for a new call arrived; the handler decides whether to take it.</summary>
    Public Event Offering As EventHandler(Of OfferingEventArgs)
    ''' <summary>A session was created, by Invite or by a call that was taken.</summary>
    Public Event SessionCreated As EventHandler(Of SessionEventArgs)
    ''' <summary>A REGISTER arrived; the handler sets the status to answer with.</summary>
    Public Event RegisterRequest As EventHandler(Of RegisteringEventArgs)

    ''' <summary>
    ''' Declared WithEvents so that OnRequestReceived is wired to RequestReceived through its
    ''' Handles clause. The layer is also where this class finds transactions, sessions and dialogs.
    ''' </summary>
    Private WithEvents _Layer As SIPTransactionLayer

    Public Sub New(ByVal localPort As Integer)
        ' The sip-style URI parser is registered before the layer starts, so the sip URIs this
        ' class builds later go through it.
        SIPStyleUriParser.RegisterSIPUriParser()
        _Layer = New SIPTransactionLayer(localPort)
    End Sub

    Public Sub Close()
        _Layer.Close()
    End Sub

    ''' <summary>A dotted address as it is, a host name as its first IPv4 address.</summary>
    Public Shared Function GetIp4(ByVal host As String) As IPAddress
        Dim address As IPAddress = Nothing
        ' TryParse also accepts IPv6 literals, so one of those comes back unchanged. Only names go
        ' to DNS, and First throws InvalidOperationException when the name has no IPv4 address.
        If IPAddress.TryParse(host, address) Then Return address
        Return Dns.GetHostAddresses(host).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
    End Function

#Region "Requests sent"

    Public Function Options(ByVal auth As SIPAuthenticationDetails) As SIPResponse.ResponseStatusCodes
        ' Fresh tags, a fresh Call-ID and CSeq 1 make this a new transaction outside any dialog.
        ' StatusOf turns a missing final response into RequestTimeout.
        Dim request As New SIPOptionsRequest(SIPTransport.TransportProtocol.UDP, auth.ContactEndpoint, auth.DisplayName, auth.UserName, auth.Domain,
                                             auth.FullyQualifiedUser, SIPRequest.NewId(), auth.FullyQualifiedUser, SIPRequest.NewId(), NewCallId(auth), 1, _Layer.RPort)
        Return StatusOf(Send(auth, request))
    End Function

    Public Function Register(ByVal auth As SIPAuthenticationDetails, ByVal expiresSeconds As Integer) As SIPResponse.ResponseStatusCodes
        ' expiresSeconds is passed through to the request as given. The status is mapped the same
        ' way as for Options.
        Dim request As New SIPRegisterRequest(SIPTransport.TransportProtocol.UDP, auth.ContactEndpoint, auth.UserName, auth.AuthId, auth.Domain, auth.FullyQualifiedUser,
                                              SIPRequest.NewId(), auth.FullyQualifiedUser, SIPRequest.NewId(), NewCallId(auth), 1, expiresSeconds, _Layer.RPort)
        Return StatusOf(Send(auth, request))
    End Function

    ''' <summary>
    ''' Calls the address ("sip:user@host", "user@host" or a user at the account's domain) and
    ''' returns its session at once; the transaction layer establishes or cancels it when the
    ''' answer comes.
    ''' </summary>
    Public Function Invite(ByVal auth As SIPAuthenticationDetails, ByVal address As String, ByVal contentType As String, ByVal body As String,
                           ByVal transferUid As String, ByVal line As Integer, ByVal service As String) As SIPSession
        ' Three forms of address are handled. "sip:bob@host" is kept as it is, "bob@host" becomes
        ' "sip:bob@host", and "1234" becomes "sip:1234@" followed by the account's domain. The
        ' check for the prefix is case-sensitive.
        Dim target As String = If(address.StartsWith("sip:"), address, If(address.Contains("@"), "sip:" & address, String.Format("sip:{0}@{1}", address, auth.Domain)))
        Dim uri As New Uri(target)
        ' From gets a new tag of ours. To has none, because the answering side adds its tag in its
        ' responses.
        Dim fromHeader As New SIPContactHeader("From", auth.DisplayName, auth.FullyQualifiedUser, SIPRequest.NewId())
        Dim toHeader As New SIPContactHeader("To", Nothing, uri, Nothing)
        Dim request As New SIPInviteRequest(uri, SIPTransport.TransportProtocol.UDP, auth.UserName, auth.ContactEndpoint, fromHeader, toHeader,
                                            SIPRequest.NewId(), NewCallId(auth), 1, _Layer.RPort) With {.Auth = auth, .ContentType = contentType, .Body = body}
        Dim session As New SIPSession(request, SIPSession.requestDirection.sent) With {.TransferUid = transferUid, .Line = line, .Service = service}
        ' For a call we place, the local party is built from From, the remote party from To, and
        ' the remote target is the To header itself. OnInvite uses the opposite order for calls we
        ' receive.
        session.Dialogs.Add(New SIPDialog(request, SIPDialog.DialogState.early, Nothing, New SIPContactHeader("From", fromHeader.Value),
                                          New SIPContactHeader("To", toHeader.Value), toHeader))
        session.LocalSDPBody = body
        ' The session is registered with the layer and announced before the sending thread starts.
        ' That way a fast response can already be matched to it.
        _Layer.AddSession(session)
        RaiseEvent SessionCreated(Me, New SessionEventArgs(session))
        Dim transaction As SIPTransaction = _Layer.CreateClientTransaction()
        ' The request goes out on a background thread so that Invite returns at once. The thread's
        ' return value is not used, and the outcome reaches the session through the layer.
        Dim sending As New Thread(Sub() transaction.SendRequest(auth, False, request)) With {.IsBackground = True}
        sending.Start()
        Return session
    End Function

    ''' <summary>Cancels a call of ours that has not been answered; True when the CANCEL was taken.</summary>
    Public Function Cancel(ByVal auth As SIPAuthenticationDetails, ByVal session As SIPSession) As Boolean
        Dim request As SIPRequest = session.OriginalInvite
        ' The CANCEL reuses the INVITE's top Via (same branch), Route set, From, To, Call-ID and
        ' CSeq number, with only the method changed. The other side matches a CANCEL to its INVITE
        ' transaction by these values.
        Dim cancelRequest As New SIPRequest(SIPRequest.RequestMethod.Cancel, request.RequestUri)
        cancelRequest.Headers.Add(request.FirstVia)
        cancelRequest.Headers.Add(New SIPStandardHeader("Max-Forwards", CStr(SIPHeader.MAX_FORWARDS)))
        cancelRequest.Headers.AddRange(request.RouteHeaders)
        cancelRequest.Headers.Add(request.FromHeader)
        cancelRequest.Headers.Add(request.ToHeader)
        cancelRequest.Headers.Add(request.CallIdHeader)
        cancelRequest.Headers.Add(New SIPCallSequenceHeader(request.CSeqHeader.Sequence, SIPRequest.RequestMethod.Cancel))
        ' Only a 200 counts as success. Any other status, or no final response at all, gives
        ' False.
        Return StatusOf(Send(auth, cancelRequest)) = SIPResponse.ResponseStatusCodes.OK
    End Function

    ''' <summary>Answers a call that was taken; True once the caller's ACK arrived.</summary>
    Public Function Accept(ByVal auth As SIPAuthenticationDetails, ByVal session As SIPSession, ByVal contentType As String, ByVal body As String) As Boolean
        ' Blocks until the caller's ACK arrives or WaitForAck gives up. The Contact is built from
        ' the account.
        Return Answer(session, contentType, body, ContactOf(auth))
    End Function

    ''' <summary>Turns down a call that was taken (486 Busy Here) and ends its session.</summary>
    Public Function Refuse(ByVal auth As SIPAuthenticationDetails, ByVal session As SIPSession) As Boolean
        ' The INVITE's server transaction must still be known to the layer; otherwise nothing is
        ' sent and the result is False.
        Dim transaction As SIPTransaction = _Layer.Find(session.OriginalInvite, SIPRequest.RequestMethod.Invite)
        If transaction Is Nothing Then Return False
        ' The 486 carries the dialog's local tag, the same one the 180 Ringing sent, so both
        ' responses name one dialog.
        transaction.SendResponse(New SIPResponse(session.OriginalInvite, SIPResponse.ResponseStatusCodes.BusyHere, session.Dialogs(0).LocalRecipient.Tag), session.OriginalInvite.ReceivedFrom)
        session.OnSessionCancelled("Refused")
        Return True
    End Function

    ''' <summary>Hangs up an established call and ends its session.</summary>
    Public Function Bye(ByVal auth As SIPAuthenticationDetails, ByVal session As SIPSession) As Boolean
        ' InDialog takes the dialog's next sequence number. The session is ended whatever the
        ' answer, and a timeout (Nothing) gives False.
        Dim response As SIPResponse = Send(auth, InDialog(SIPRequest.RequestMethod.Bye, auth, session.Dialogs(0)))
        session.OnSessionEnded()
        Return response IsNot Nothing AndAlso response.StatusCode < 300
    End Function

    ''' <summary>Offers a new SDP body in the call (hold, for example); the layer ACKs a 2xx.</summary>
    Public Function ReInvite(ByVal auth As SIPAuthenticationDetails, ByVal session As SIPSession, ByVal contentType As String, ByVal body As String) As SIPResponse
        ' LocalSDPBody is set before sending, so it holds the new body even when the other side
        ' refuses the offer.
        Dim request As New SIPReinviteRequest(session.Dialogs(0), ContactOf(auth), NewVia(auth)) With {.ContentType = contentType, .Body = body}
        session.LocalSDPBody = body
        ' The layer ACKs a 2xx and then raises SessionEstablished; waiting for that keeps the
        ' next request in the dialog behind the ACK.
        Dim acknowledged As New ManualResetEvent(False)
        Dim onEstablished As EventHandler(Of SessionEventArgs) = Sub(sender, e) acknowledged.Set()
        AddHandler session.SessionEstablished, onEstablished
        Try
            Dim response As SIPResponse = Send(auth, request)
            ' The wait happens only after a 2xx and is bounded by T2. A timeout is not reported,
            ' and the response is returned either way.
            If response IsNot Nothing AndAlso response.StatusCode < 300 Then acknowledged.WaitOne(SIPTransport.T2)
            Return response
        Finally
            ' The handler is removed in Finally so that repeated re-INVITEs do not pile handlers
            ' onto the session.
            RemoveHandler session.SessionEstablished, onEstablished
        End Try
    End Function

    ''' <summary>Asks the other party to call referTo (a transfer); True when it accepted.</summary>
    Public Function Refer(ByVal auth As SIPAuthenticationDetails, ByVal session As SIPSession, ByVal referTo As String) As Boolean
        ' Any status below 300 counts as accepted, for example a 202.
        Dim response As SIPResponse = Send(auth, New SIPReferRequest(session.Dialogs(0), ContactOf(auth), NewVia(auth), referTo, auth.FullyQualifiedUser))
        Return response IsNot Nothing AndAlso response.StatusCode < 300
    End Function

    ''' <summary>Sends a DTMF key in the call as an INFO request; True when it was taken.</summary>
    Public Function Info(ByVal auth As SIPAuthenticationDetails, ByVal session As SIPSession, ByVal key As String) As Boolean
        ' The key travels in the INFO body built by SIPInfoRequest. Any status below 300 counts as
        ' taken.
        Dim response As SIPResponse = Send(auth, New SIPInfoRequest(session.Dialogs(0), ContactOf(auth), NewVia(auth), key))
        Return response IsNot Nothing AndAlso response.StatusCode < 300
    End Function

    ''' <summary>
    ''' Sends the request in a client transaction and waits for its final response; a 401 or 407
    ''' is answered once with the digest credentials. Nothing when no final response came.
    ''' </summary>
    Private Function Send(ByVal auth As SIPAuthenticationDetails, ByVal request As SIPRequest) As SIPResponse
        Dim response As SIPResponse = SendAndWait(auth, request)
        ' Only one retry with credentials is made. If the authenticated request is challenged
        ' again, that 401 or 407 is returned as the result.
        If response IsNot Nothing AndAlso (response.StatusCode = SIPResponse.ResponseStatusCodes.Unauthorized OrElse response.StatusCode = SIPResponse.ResponseStatusCodes.ProxyAuthenticationRequired) Then
            response = SendAndWait(auth, request.Authenticated(response, auth))
        End If
        Return response
    End Function

    Private Function SendAndWait(ByVal auth As SIPAuthenticationDetails, ByVal request As SIPRequest) As SIPResponse
        Dim transaction As SIPTransaction = _Layer.CreateClientTransaction()
        ' SendRequest may return a provisional response. The loop then polls LastResponse every 20
        ' ms until a final response arrives or TMax has passed.
        Dim response As SIPResponse = transaction.SendRequest(auth, False, request)
        Dim giveUpAt As DateTime = Now.AddMilliseconds(SIPTransport.TMax)
        While response IsNot Nothing AndAlso response.Provisional AndAlso Now < giveUpAt
            Thread.Sleep(20)
            response = transaction.LastResponse
        End While
        ' A response that is still provisional at the deadline is treated like no response at all.
        Return If(response IsNot Nothing AndAlso response.Provisional, Nothing, response)
    End Function

    Private Shared Function StatusOf(ByVal response As SIPResponse) As SIPResponse.ResponseStatusCodes
        ' Without a response, the result is RequestTimeout, so callers cannot tell a real timeout
        ' status from silence.
        Return If(response Is Nothing, SIPResponse.ResponseStatusCodes.RequestTimeout, CType(response.StatusCode, SIPResponse.ResponseStatusCodes))
    End Function

    Private Function InDialog(ByVal method As SIPRequest.RequestMethod, ByVal auth As SIPAuthenticationDetails, ByVal dialog As SIPDialog) As SIPRequest
        Dim request As New SIPRequest(method, SIPInDialogRequest.GetRequestUri(dialog), dialog, ContactOf(auth), dialog.GetNextSequenceNumber())
        ' The new Via goes in at index 0 so that it is the topmost header. Its fresh branch makes
        ' each in-dialog request its own transaction.
        request.Headers.Insert(0, NewVia(auth))
        ' Route headers come from the dialog's route set and target URI, the same way
        ' SIPAckRequest builds them.
        request.Headers.AddRange(SIPInDialogRequest.GetRouteHeaders(dialog.Routes, dialog.TargetUri))
        Return request
    End Function

    Private Function NewVia(ByVal auth As SIPAuthenticationDetails) As SIPViaHeader
        ' Each call makes a new branch id. The rport parameter is added only when the layer's
        ' RPort is set.
        Return If(_Layer.RPort, New SIPViaHeader(SIPTransport.TransportProtocol.UDP, auth.ContactEndpoint, SIPRequest.NewId(), "rport"),
                  New SIPViaHeader(SIPTransport.TransportProtocol.UDP, auth.ContactEndpoint, SIPRequest.NewId()))
    End Function

    Private Shared Function ContactOf(ByVal auth As SIPAuthenticationDetails) As SIPContactHeader
        ' IPEndPoint prints as address:port, so the Contact reads <sip:user@address:port> with the
        ' account's user name.
        Return New SIPContactHeader("Contact", String.Format("<sip:{0}@{1}>", auth.UserName, auth.ContactEndpoint))
    End Function

    Private Shared Function NewCallId(ByVal auth As SIPAuthenticationDetails) As String
        ' A random id plus "@" and the contact address. Options, Register and Invite each get a
        ' new one, so each starts its own call.
        Return SIPRequest.NewId() & "@" & auth.ContactEndpoint.Address.ToString()
    End Function

#End Region

#Region "Requests received"

    Private Sub OnRequestReceived(ByVal sender As Object, ByVal e As RequestReceivedEventArgs) Handles _Layer.RequestReceived
        Dim request As SIPRequest = e.Request
        Try
            ' A request sent again gets the answer its first copy got.
            Dim existing As SIPTransaction = If(request.Method = SIPRequest.RequestMethod.Ack, Nothing, _Layer.Find(request, request.Method))
            ' A matching transaction that has not answered yet falls through, and the request is
            ' handled afresh.
            If existing IsNot Nothing AndAlso existing.Responses.Count > 0 Then
                existing.ResendResponse()
                Return
            End If
            Select Case request.Method
                Case SIPRequest.RequestMethod.Invite
                    ' An INVITE without a To tag opens a new call. One with a tag belongs to an
                    ' existing dialog, so it is a re-INVITE.
                    If request.ToHeader.Tag Is Nothing Then OnInvite(request) Else OnReinvite(request)
                Case SIPRequest.RequestMethod.Ack
                    Dim dialog As SIPDialog = _Layer.FindDialog(request)
                    ' The ACK is handed to its dialog, which releases WaitForAck in Answer. A
                    ' request that is not a SIPAckRequest makes DirectCast throw, and the catch
                    ' below logs it.
                    If dialog IsNot Nothing Then dialog.AckReceived(DirectCast(request, SIPAckRequest))
                Case SIPRequest.RequestMethod.Bye
                    Dim session As SIPSession = _Layer.FindSession(request)
                    ' 200 is sent before the session is ended; a BYE for an unknown call gets 481.
                    Respond(request, If(session Is Nothing, SIPResponse.ResponseStatusCodes.CallTransactionDoesNotExist, SIPResponse.ResponseStatusCodes.OK))
                    If session IsNot Nothing Then session.OnSessionEnded()
                Case SIPRequest.RequestMethod.Cancel
                    OnCancel(request)
                Case SIPRequest.RequestMethod.Register
                    Dim registering As New RegisteringEventArgs(request)
                    RaiseEvent RegisterRequest(Me, registering)
                    ' Result starts as NotFound in RegisteringEventArgs, so with no handler
                    ' attached every REGISTER gets 404. Below 300, the request's Contact is echoed
                    ' back as the binding.
                    Dim response As New SIPResponse(request, CType(registering.Result, SIPResponse.ResponseStatusCodes), SIPRequest.NewId())
                    If registering.Result < 300 Then response.Headers.Add(request.ContactHeader)
                    _Layer.CreateServerTransaction(request).SendResponse(response, request.ReceivedFrom)
                Case SIPRequest.RequestMethod.Notify
                    Dim dialog As SIPDialog = _Layer.FindDialog(request)
                    If dialog IsNot Nothing Then dialog.NotiyReceived(request)
                    ' NOTIFY gets 200 whether or not a dialog matched it.
                    Respond(request, SIPResponse.ResponseStatusCodes.OK)
                Case SIPRequest.RequestMethod.Info
                    Log.WriteLine("INFO received - {0}", request.Body)
                    ' The body is logged in full. The status depends only on whether the call's
                    ' session exists.
                    Respond(request, If(_Layer.FindSession(request) Is Nothing, SIPResponse.ResponseStatusCodes.CallTransactionDoesNotExist, SIPResponse.ResponseStatusCodes.OK))
                Case Else
                    ' Any other method gets NotAcceptableHere.
                    Respond(request, SIPResponse.ResponseStatusCodes.NotAcceptableHere)
            End Select
        Catch ex As Exception
            ' After an exception this handler sends no further response. The request is only
            ' logged.
            Log.WriteError("Request {0} - {1}", request.Method, ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' A new call: 100 Trying, then Offering. A call that is taken gets its session, 180 Ringing
    ''' and SessionCreated, and is answered at once when the handler chose now with a body.
    ''' </summary>
    Private Sub OnInvite(ByVal request As SIPRequest)
        Dim transaction As SIPTransaction = _Layer.CreateServerTransaction(request)
        ' The 100 Trying goes out before Offering is raised, so a slow handler does not leave the
        ' caller without a response. It carries no tag because it starts no dialog.
        transaction.SendResponse(New SIPResponse(request, SIPResponse.ResponseStatusCodes.Trying, Nothing), request.ReceivedFrom)
        ' One tag serves the 486, the 180, and later the 200 through dialog.LocalRecipient.Tag, so
        ' every response to this INVITE names the same dialog.
        Dim localTag As String = SIPRequest.NewId()

        Dim offering As New OfferingEventArgs(request)
        RaiseEvent Offering(Me, offering)
        ' RejectCall is the default in OfferingEventArgs, so with no Offering handler every new
        ' call gets 486.
        If offering.Accept = OfferingEventArgs.AcceptType.RejectCall Then
            transaction.SendResponse(New SIPResponse(request, SIPResponse.ResponseStatusCodes.BusyHere, localTag), request.ReceivedFrom)
            Return
        End If

        Dim session As New SIPSession(DirectCast(request, SIPInviteRequest), SIPSession.requestDirection.received)
        Dim local As New SIPContactHeader("To", request.ToHeader.Value) With {.Tag = localTag}
        Dim remote As New SIPContactHeader("From", request.FromHeader.Value)
        ' The remote target is the caller's Contact header, or its From header when the INVITE has
        ' no Contact.
        session.Dialogs.Add(New SIPDialog(request, SIPDialog.DialogState.early, transaction, local, remote, If(request.ContactHeader, remote)))
        If request.Body IsNot Nothing Then session.RemoteSDPBody = request.Body
        ' The session is registered before the 180 goes out, so an early CANCEL or BYE can find it
        ' through the layer.
        _Layer.AddSession(session)
        Dim ringing As New SIPResponse(request, SIPResponse.ResponseStatusCodes.Ringing, localTag)
        ringing.Headers.Add(ContactOf(request))
        transaction.SendResponse(ringing, request.ReceivedFrom)
        RaiseEvent SessionCreated(Me, New SessionEventArgs(session))

        ' Only now with a body answers straight away. With AcceptCall, or now without a body, the
        ' call keeps ringing until Accept is called.
        If offering.Accept = OfferingEventArgs.AcceptType.now AndAlso offering.AcceptBody IsNot Nothing Then
            ' Answer runs on its own thread because it blocks until the ACK arrives. The Contact
            ' is the request URI the call reached us by.
            Dim answering As New Thread(Sub() Answer(session, offering.AcceptContentType, offering.AcceptBody, ContactOf(request))) With {.IsBackground = True}
            answering.Start()
        End If
    End Sub

    ''' <summary>Sends 200 OK with the body, repeated until the ACK comes; True once it came.</summary>
    Private Function Answer(ByVal session As SIPSession, ByVal contentType As String, ByVal body As String, ByVal contact As SIPContactHeader) As Boolean
        Dim request As SIPRequest = session.OriginalInvite
        Dim transaction As SIPTransaction = _Layer.Find(request, SIPRequest.RequestMethod.Invite)
        ' False when the layer no longer has the INVITE's server transaction.
        If transaction Is Nothing Then Return False
        Dim dialog As SIPDialog = session.Dialogs(0)
        Dim ok As New SIPResponse(request, SIPResponse.ResponseStatusCodes.OK, dialog.LocalRecipient.Tag) With {.ContentType = contentType, .Body = body}
        ok.Headers.Add(contact)
        session.LocalSDPBody = body
        ' Any earlier ACK is cleared first, so the wait below needs an ACK to this 200. The resend
        ' timer repeats the 200 until it is stopped.
        dialog.ClearAck()
        transaction.StartResponseResendTimer(ok, request.ReceivedFrom)
        Dim ack As SIPAckRequest = dialog.WaitForAck()
        ' The timer is stopped whether or not the ACK came, before the result is known.
        transaction.StopResponseResendTimer()
        If ack Is Nothing Then Return False
        dialog.State = SIPDialog.DialogState.established
        ' SessionEstablished gets the caller's offer from the INVITE body, not the answer we sent.
        session.OnSessionEstablished(request.Body)
        Return True
    End Function

    ''' <summary>A new offer in a call: the session's SessionReinvite handler decides, as for Offering.</summary>
    Private Sub OnReinvite(ByVal request As SIPRequest)
        Dim session As SIPSession = _Layer.FindSession(request)
        If session Is Nothing Then
            ' A re-INVITE for an unknown call gets 481.
            Respond(request, SIPResponse.ResponseStatusCodes.CallTransactionDoesNotExist)
            Return
        End If
        Dim offering As New OfferingEventArgs(request)
        ' Accept starts as RejectCall, so unless the session's handler changes it, the re-INVITE
        ' is refused with NotAcceptableHere.
        session.OnSessionReinvite(offering)
        If offering.Accept = OfferingEventArgs.AcceptType.RejectCall Then
            Respond(request, SIPResponse.ResponseStatusCodes.NotAcceptableHere)
            Return
        End If
        If request.Body IsNot Nothing Then session.RemoteSDPBody = request.Body
        ' Without a new body from the handler, the previous LocalSDPBody is sent again in the 200.
        If offering.AcceptBody IsNot Nothing Then session.LocalSDPBody = offering.AcceptBody
        Dim ok As New SIPResponse(request, SIPResponse.ResponseStatusCodes.OK, Nothing) With {.ContentType = offering.AcceptContentType, .Body = session.LocalSDPBody}
        ok.Headers.Add(ContactOf(request))
        ' Unlike Answer, nothing waits for the ACK here. It arrives later through the Ack case and
        ' goes to the dialog.
        _Layer.CreateServerTransaction(request).SendResponse(ok, request.ReceivedFrom)
    End Sub

    ''' <summary>200 OK for the CANCEL, 487 for the INVITE it cancels, and the session cancelled.</summary>
    Private Sub OnCancel(ByVal request As SIPRequest)
        ' The CANCEL shares its Via branch with the INVITE, so it locates the INVITE's server
        ' transaction. A completed INVITE already has its final response and gets 481.
        Dim inviteTransaction As SIPTransaction = _Layer.Find(request, SIPRequest.RequestMethod.Invite)
        If inviteTransaction Is Nothing OrElse inviteTransaction.State = SIPTransaction.TransactionState.completed Then
            Respond(request, SIPResponse.ResponseStatusCodes.CallTransactionDoesNotExist)
            Return
        End If
        ' The CANCEL is answered before the INVITE. The INVITE then gets 487, using the dialog's
        ' tag when a session exists and a fresh tag otherwise.
        Respond(request, SIPResponse.ResponseStatusCodes.OK)
        Dim session As SIPSession = _Layer.FindSessionMatchRequest(inviteTransaction.Request)
        Dim tag As String = If(session Is Nothing, SIPRequest.NewId(), session.Dialogs(0).LocalRecipient.Tag)
        inviteTransaction.SendResponse(New SIPResponse(inviteTransaction.Request, SIPResponse.ResponseStatusCodes.RequestTerminated, tag), inviteTransaction.Request.ReceivedFrom)
        ' The transaction is marked cancelled before the session hears of it.
        inviteTransaction.State = SIPTransaction.TransactionState.cancelled
        If session IsNot Nothing Then session.OnSessionCancelled("Cancelled")
    End Sub

    Private Sub Respond(ByVal request As SIPRequest, ByVal status As SIPResponse.ResponseStatusCodes)
        ' Each response gets a fresh random tag and a new server transaction for the request.
        _Layer.CreateServerTransaction(request).SendResponse(New SIPResponse(request, status, SIPRequest.NewId()), request.ReceivedFrom)
    End Sub

    ''' <summary>Our Contact in answers to a request: the request URI it reached us by.</summary>
    Private Shared Function ContactOf(ByVal request As SIPRequest) As SIPContactHeader
        ' The request URI is used as our Contact, so in-dialog requests come back to the address
        ' the caller used.
        Return New SIPContactHeader("Contact", Nothing, request.RequestUri, Nothing)
    End Function

#End Region

End Class
