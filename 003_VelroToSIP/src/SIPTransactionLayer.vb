Imports System.Net
Imports System.Threading
Imports VelroTo.Common
Imports Timer = System.Timers.Timer

'<summary>
'Handles SIP transactions
'</summary>
Friend Class SIPTransactionLayer

	''' <summary>
	''' Every transaction created by this layer is added here under transactionsLock. In this
	''' class only purgeTransaction removes entries, and the timer purge is what reaches them.
	''' </summary>
	Private transactions As New List(Of SIPTransaction)

	Private transactionsLock As New Object()

	Private initialEndPoint As IPEndPoint

	Private WithEvents _UdpTransport As SIPTransportUDP
	Private WithEvents _TcpTransport As SIPTransportTCP

	Public Event RequestReceived As EventHandler(Of RequestReceivedEventArgs)
	Public Event ResponseReceived As EventHandler(Of ResponseReceivedEventArgs)

	''' <summary>
	''' Ticks every 3000 ms on thread-pool threads. Each tick checks the keep-alive and purges
	''' old transactions. It is started in the constructor and never stopped here.
	''' </summary>
	Private WithEvents _Timer As New Timer(3000)

	'SIP Sessions list
	Private SIPSessions As New List(Of SIPSession)
	''' <summary>
	''' Guards SIPSessions. Every session lookup reads Dialogs(0), so each added session must
	''' already have at least one dialog.
	''' </summary>
	Private SIPSessionsLock As New Object

	Private localPort As Integer

	Private _RPort As Boolean = True

	Private keepAliveEndPoint As IPEndPoint

	'This is used to send the Prack?
	Public Class TransactionResponsePair
		Public Session As SIPSession
		Public Transaction As SIPTransaction
		Public Response As SIPResponse

		Public Sub New(ByVal transaction As SIPTransaction, ByVal response As SIPResponse)
			Me.Transaction = transaction
			Me.Response = response
		End Sub

	End Class

	''' <summary>
	''' Only the UDP transport is created here. _TcpTransport stays Nothing, which is why
	''' Enabled and Close test it before use.
	''' </summary>
	Public Sub New(ByVal localPort As Integer)
		Me.localPort = localPort

		'Starts the _UdpTransport
		Me._UdpTransport = New SIPTransportUDP(Me.localPort)

		Me._Timer.Start()
	End Sub

	'<summary>
	'Recreates and start "__udpTransport"
	'</summary>
	Public Sub Reset()
		' The transaction list and the timer are left as they are. TCP is closed but not
		' recreated, so only UDP listens after a reset.
		If Me._UdpTransport IsNot Nothing Then
			Me._UdpTransport.Close()
		End If

		If Me._TcpTransport IsNot Nothing Then
			Me._TcpTransport.Close()
		End If

		'Reset UDP Transport listener
		Me._UdpTransport = New SIPTransportUDP(Me.localPort)
	End Sub

	'<summary>
	'Sets _UdpTransport.Enabled property
	'</summary>
	Public Property Enabled() As Boolean
		Get
			' Reports the UDP transport only; a TCP transport's state is not reflected.
			Return Me._UdpTransport.Enabled
		End Get
		Set(ByVal value As Boolean)
			'UDP
			Me._UdpTransport.Enabled = value

			'TCP
			If Me._TcpTransport IsNot Nothing Then
				Me._TcpTransport.Enabled = value
			End If

		End Set
	End Property

	'<summary>
	'If set when the AccountManager starts then a keep-alive is sent to this end point every few seconds
	'</summary>
	Public Property UdpKeepAliveEp() As IPEndPoint
		Get
			Return Me.keepAliveEndPoint
		End Get
		Set(ByVal value As IPEndPoint)
			Me.keepAliveEndPoint = value
		End Set
	End Property

	'<summary>
	'Locates a transaction matching the specified response
	'</summary>
	'<param name="response"></param>
	'<returns></returns>
	Public Function Find(ByVal response As SIPResponse) As SIPTransaction
		' Branch alone is not enough. A CANCEL reuses its INVITE's branch, so CSeq method and
		' sequence must also agree. The first match wins, and Nothing means no match.
		If response.FirstVia Is Nothing Then
			Throw New ArgumentNullException("response.FirstVia")
		End If

		Dim branch As String = response.FirstVia.Branch

		'Try to find a matching transaction in current transactions list by branch
		Dim transaction As SIPTransaction
		Dim matching As SIPTransaction = Nothing
		SyncLock Me.transactionsLock
			For Each transaction In Me.transactions

				If transaction.Request IsNot Nothing AndAlso transaction.Request.FirstVia IsNot Nothing _
					AndAlso transaction.Request.FirstVia.Branch = branch _
					AndAlso response.CSeqHeader.Method = transaction.Request.CSeqHeader.Method _
					AndAlso response.CSeqHeader.Sequence = transaction.Request.CSeqHeader.Sequence Then

					matching = transaction
					Exit For
				End If

			Next
		End SyncLock

		Return matching
	End Function

	'<summary>
	'Locates a transaction matching the specified request
	'</summary>
	'<param name="request"></param>
	'<param name="matchMethod"></param>
	'<returns></returns>
	Public Function [Find](ByVal request As SIPRequest, ByVal matchMethod As SIPRequest.RequestMethod) As SIPTransaction

		Dim viaHeader = request.FirstVia
		' A branch with the RFC 3261 magic cookie is matched by branch, Via endpoint and
		' method only. If that finds nothing, Nothing is returned without trying the header
		' comparison below.
		If viaHeader IsNot Nothing AndAlso viaHeader.Branch IsNot Nothing AndAlso viaHeader.IsBranchMagic Then
			Dim branch As String = request.FirstVia.Branch

			'Try and find a matching uas transaction using the branch and endpoint
			Dim matching As SIPTransaction = Nothing
			SyncLock Me.transactionsLock
				For Each transaction As SIPTransaction In Me.transactions
					If transaction.Request IsNot Nothing Then
						Dim tvia = transaction.Request.FirstVia
						If tvia IsNot Nothing AndAlso tvia.Branch = branch AndAlso tvia.EndPoint.Equals(viaHeader.EndPoint) AndAlso transaction.Request.Method = matchMethod Then
							SIPClient.Log.WriteVerbose("Find transaction successful")
							matching = transaction
							Exit For
						End If
					End If
				Next

			End SyncLock

			Return matching
		End If


		'Trying to find a matching request by matching various header elements
		SyncLock Me.transactionsLock
			For Each transaction As SIPTransaction In Me.transactions
				If transaction.Request IsNot Nothing AndAlso request.RequestUri = transaction.Request.RequestUri AndAlso request.ToHeader.Tag = transaction.Request.ToHeader.Tag AndAlso request.FromHeader.Tag = transaction.Request.FromHeader.Tag _
					AndAlso request.CallIdHeader.Value = transaction.Request.CallIdHeader.Value AndAlso request.CSeqHeader.Value = transaction.Request.CSeqHeader.Value AndAlso request.FirstVia.EndPoint.Equals(transaction.Request.FirstVia.EndPoint) Then

					Return transaction
				End If

			Next

		End SyncLock

		Return Nothing
	End Function

	'<summary>
	'Generates a new client transaction to attempt to complete a SIPRequest
	'</summary>
	'<returns>A new instance of a SIP transaction connected to this SIP transport</returns>
	Public Function CreateClientTransaction() As SIPTransaction
		' Client transactions are always bound to UDP, even when a TCP transport exists.
		Dim transaction As New SIPTransaction(Me._UdpTransport)

		SyncLock Me.transactionsLock
			If SIPClient.Log IsNot Nothing Then
				SIPClient.Log.WriteVerbose("Adding new client transaction to transactions collection")
			End If

			Me.transactions.Add(transaction)
		End SyncLock

		Return transaction
	End Function

	'<summary>
	'Creates a new server transaction in response to a SIPRequest
	'</summary>
	'<param name="request"></param>
	'<returns>A new instance of a SIP transaction connected to this SIP transport</returns>
	Public Function CreateServerTransaction(ByVal request As SIPRequest) As SIPTransaction
		Dim initialState As SIPTransaction.TransactionState

		' INVITE server transactions start in Proceeding and all others in Trying, following
		' the RFC 3261 server state machines.
		initialState = If(request.Method = SIPRequest.RequestMethod.Invite, SIPTransaction.TransactionState.provisional, SIPTransaction.TransactionState.active)

		Dim transaction As New SIPTransaction(Me._UdpTransport, request, initialState)

		SyncLock Me.transactionsLock
			If SIPClient.Log IsNot Nothing Then
				SIPClient.Log.WriteVerbose("Adding new server transaction to transactions collection")
			End If

			Me.transactions.Add(transaction)
		End SyncLock

		Return transaction
	End Function

	'<summary>
	'Makes sure that all transaction timers have stopped and sockets are closed
	'</summary>
	Public Sub Close()
		' Transactions are aborted but stay in the list until the timer purges them.
		SyncLock Me.transactionsLock
			For Each transaction As SIPTransaction In Me.transactions
				'Terminate all transactions 
				transaction.Abort()
			Next
		End SyncLock

		'Closes all open Transports
		If Me._UdpTransport IsNot Nothing Then
			Me._UdpTransport.Close()
		End If

		If Me._TcpTransport IsNot Nothing Then
			Me._TcpTransport.Close()
		End If

	End Sub

	'<summary>
	'Handles traffic coming in  on the __udpTransport
	'</summary>
	'<param name="sender"></param>
	'<param name="e"></param>
	Private Sub handleUDPTransportDataReceived(ByVal sender As Object, ByVal e As UADataReceivedEventArgs) _
	Handles _UdpTransport.DataReceived

		'Split the Data and process SIP
		If e.Data.StartsWith("SIP/2.0") Then
			handleSIPResponse(New SIPResponse(e.Data, e.EndPoint))

		ElseIf e.Data.Contains("SIP/2.0") Then

			handleSIPRequest(SIPRequest.GetRequest(e.Data, e.EndPoint), e.EndPoint)
		ElseIf e.Data = vbCr & vbLf & vbCr & vbLf Then
			'This is a stateful protocol keep alive
			SIPClient.Log.WriteVerbose("SIP Keep alive received (CR LF CR LF)")
		ElseIf e.Data = ChrW(AscW(Chr(&H0))) & ChrW(AscW(Chr(&H0))) & ChrW(AscW(Chr(&H0))) & ChrW(AscW(Chr(&H0))) Then
			'This is a stateful protocol keep alive
			SIPClient.Log.WriteVerbose("SIP Keep alive received (00 00 00 00)")
		Else
			Dim unknown As Byte() = System.Text.Encoding.UTF8.GetBytes(e.Data)
			SIPClient.Log.WriteWarning("Unexpected data recieved ({0} bytes) - {1} from {2}", e.Data.Length, BitConverter.ToString(unknown), e.EndPoint.ToString())
		End If
	End Sub

	Private Sub handleTCPTransportDataReceived(ByVal sender As Object, ByVal e As UADataReceivedEventArgs) Handles _TcpTransport.DataReceived
		' TCP has no keep-alive test, so anything that is not a response is parsed as a
		' request.
		If e.Data.StartsWith("SIP/2.0") Then
			handleSIPResponse(New SIPResponse(e.Data, e.EndPoint))
		Else
			handleSIPRequest(SIPRequest.GetRequest(e.Data, e.EndPoint), e.EndPoint)
		End If

	End Sub

	''' <summary>
	''' Set when a reliable provisional response arrives before its session is registered.
	''' AddSession consumes it and clears it.
	''' </summary>
	Public Property SendPrack As Boolean

	''' <summary>
	''' There is one pending slot. A second deferred pair replaces one that AddSession has not
	''' yet consumed.
	''' </summary>
	Public Property PrackTrp As TransactionResponsePair

	'<summary>
	'Once found, notify transaction of response
	'</summary>
	'<param name="response"></param>
	Private Sub handleSIPResponse(ByVal response As SIPResponse)
		If response Is Nothing Then
			Throw New ArgumentNullException("response")
		End If

		' Find throws when the response has no Via, and that exception is not caught here.
		Dim trans As SIPTransaction = Me.Find(response)

		' If the one-line summary cannot be built, the catch writes each field on its own
		' line. The fields that can be read still reach the log.
		Try
			SIPClient.Log.WriteLine(String.Format("START - Process Response received from {0}: {1} {2} - {3},{4},{5}", response.ReceivedFrom, response.StatusCode, response.ReasonPhrase, response.CallIdHeader.Value, response.FromHeader.Tag, response.ToHeader.Tag))
		Catch ex As Exception
			SIPClient.Log.WriteError(String.Format("Process Response received from {0}", response.GetMessage()))
			SIPClient.Log.WriteError("{0}", response.ReceivedFrom)
			SIPClient.Log.WriteError("{0}", response.StatusCode)
			SIPClient.Log.WriteError("{0}", response.ReasonPhrase)
			SIPClient.Log.WriteError("{0}", response.CallIdHeader.Value)
			SIPClient.Log.WriteError("{0}", response.FromHeader.Tag)
			SIPClient.Log.WriteError("{0}", response.ToHeader.Tag)
		End Try

		If trans Is Nothing Then
			SIPClient.Log.WriteWarning("Unmatched response received - {0}", response.GetMessage())
		Else

			' Only 101 to 199 are checked, so 100 Trying never triggers a PRACK. Listing
			' 100rel in either Require or Supported is treated the same.
			If response.StatusCode > 100 AndAlso response.StatusCode < 200 Then
				For Each header As SIPHeader In response.Headers
					If header.Name = "Require" OrElse header.Name = "Supported" Then
						If header.Value.Contains("100rel") Then

							Dim tr As New TransactionResponsePair(trans, response)
							Dim req As SIPRequest = trans.Request
							Dim session As SIPSession = Me.FindSessionMatchRequest(req)
							' With no session yet, the PRACK waits for AddSession. With a
							' session, it is sent now only for 183 or 180; other 1xx codes get
							' none.
							If session Is Nothing Then
								SIPClient.Log.WriteLine("100rel found - sending PRACK (later) from SIPTransactionLayer.ProcessResponse")
								PrackTrp = New TransactionResponsePair(trans, response)
								SendPrack = True
							ElseIf response.StatusCode = SIPResponse.ResponseStatusCodes.SessionProgress OrElse response.StatusCode = SIPResponse.ResponseStatusCodes.Ringing Then

								SIPClient.Log.WriteLine("100rel found - sending PRACK (now) from SIPTransactionLayer.ProcessResponse")
								'Only reliable for Ringing
								tr.Session = Me.FindSessionMatchRequest(trans.Request)
								Me.sendPrackRequest(tr)
							End If
							' At most one PRACK is produced per response, even if several
							' headers list 100rel.
							Exit For
						End If
					End If
				Next
			End If
			If response.StatusCode = SIPResponse.ResponseStatusCodes.SessionProgress AndAlso trans.Request.Method = SIPRequest.RequestMethod.Prack Then
				SIPClient.Log.WriteLine("OK response to PRACK received, do not resend")
				trans.Abort()
			End If
			' Final responses reach this block, and so do 180 or 183 carrying SDP. Other
			' provisional responses skip event, ACK and session handling.
			If response.StatusCode >= 200 OrElse ((response.StatusCode = SIPResponse.ResponseStatusCodes.SessionProgress OrElse response.StatusCode = SIPResponse.ResponseStatusCodes.Ringing) AndAlso response.ContentType = "application/sdp") Then
				'This is a final INVITE response that requires an ACK to be sent.

				'Notify the transaction layer user
				If response.StatusCode <> SIPResponse.ResponseStatusCodes.RequestTerminated Then
					RaiseEvent ResponseReceived(Me, New ResponseReceivedEventArgs(response, trans))
				End If

				If trans.Request.Method = SIPRequest.RequestMethod.Invite Then
					If response.StatusCode <> SIPResponse.ResponseStatusCodes.RequestPending AndAlso response.StatusCode >= 300 Then
						'Send an ACK if the response is a final error response other than Request Pending
						'NB - The ACK for a 2xx response should not be sent here.
						sendACK(trans.Request, response)
					End If

					' A 401 or 407 is answered by sending the INVITE again with the credentials.
					If response.StatusCode = SIPResponse.ResponseStatusCodes.Unauthorized OrElse response.StatusCode = SIPResponse.ResponseStatusCodes.ProxyAuthenticationRequired Then
						'Authenticate and resend
						ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf resendAuthenticated), New TransactionResponsePair(trans, response))
					Else
						' The session may not be registered yet, so the lookup runs on the
						' thread pool and polls instead of blocking the receive thread.
						ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf waitForSessionToBeCreated), New TransactionResponsePair(trans, response))

					End If
				End If
			End If
			' Runs for every matched response, including 100 and those handled above, after
			' the event has been raised.
			trans.SignalResponseReceived(response)
		End If

		SIPClient.Log.WriteVerbose(String.Format("END - Process Response received from {0}: {1} {2} - {3},{4},{5}", response.ReceivedFrom, response.StatusCode, response.ReasonPhrase, response.CallIdHeader.Value, response.FromHeader.Tag, response.ToHeader.Tag))
	End Sub

	''' <summary>
	''' Sends a challenged INVITE again with the digest answer, in a new transaction, and makes it
	''' the session's INVITE so that a later CANCEL matches it.
	''' </summary>
	Private Sub resendAuthenticated(ByVal state As Object)
		Try
			Dim trp As TransactionResponsePair = DirectCast(state, TransactionResponsePair)
			Dim invite As SIPInviteRequest = TryCast(trp.Transaction.Request, SIPInviteRequest)
			If invite Is Nothing OrElse invite.Auth Is Nothing Then Return
			Dim resend As SIPInviteRequest = DirectCast(invite.Authenticated(trp.Response, invite.Auth), SIPInviteRequest)
			Dim session As SIPSession = Me.FindSessionMatchRequest(invite)
			If session IsNot Nothing Then session.SetValues(resend, session.Direction)
			Me.CreateClientTransaction().SendRequest(invite.Auth, False, resend)
		Catch ex As Exception
			SIPClient.Log.WriteError("resendAuthenticated - {0}", ex.ToString())
		End Try
	End Sub

	'<summary>
	'We send the ACK directly to the remote return address for the invite
	'to making it really really simple not to pay much heed to crazy routing requirements
	'</summary>
	Private Sub sendACK(ByVal originalRequest As SIPRequest, ByVal response As SIPResponse)
		' The ACK goes straight to where the INVITE was sent, with no transaction, so this
		' layer never retransmits it.
		Dim ack As New SIPAckRequest(originalRequest, response)
		Me.SendRequestWithoutTransaction(originalRequest.SentTo, ack)
	End Sub

	'<summary>
	'Sends the PRACK for a reliable provisional response
	'</summary>
	'<param name="state"></param>
	Private Sub sendPrackRequest(ByVal state As Object)
		' RAck is the RSeq value, a space, then the whole CSeq value. For example, RSeq 1 and
		' CSeq "1 INVITE" give "RAck: 1 1 INVITE". Session must be set before this runs.
		Dim trp As TransactionResponsePair = DirectCast(state, TransactionResponsePair)
		Dim rseql As SIPHeader = trp.Response.GetHeader("RSEQ")
		Dim cseq As SIPHeader = trp.Response.GetHeader("CSEQ")
		If rseql IsNot Nothing And cseq IsNot Nothing Then
			Dim prack As New SIPPrackRequest(trp.Session, trp.Transaction, trp.Response)
			Dim rack As New SIPStandardHeader("RAck", String.Format("{0} {1}", rseql.Value, cseq.Value))
			prack.Headers.Add(rack)
			Dim inv As SIPInviteRequest = TryCast(trp.Session.OriginalInvite, SIPInviteRequest)
			If inv IsNot Nothing Then
				' For an INVITE session the PRACK gets its own client transaction on the
				' INVITE's leg. Otherwise it is sent once, out of transaction.
				Me.CreateClientTransaction().SendRequest(inv.Auth, False, prack)
			Else
				SendRequestWithoutTransaction(trp.Session.OriginalInvite.SentTo, prack)
			End If
		End If
	End Sub

	''' <summary>
	''' Same as sendPrackRequest, except the PRACK is built from the session's request instead
	''' of the transaction.
	''' </summary>
	Private Sub sendSessionPrack(ByVal state As Object)
		Dim trp As TransactionResponsePair = DirectCast(state, TransactionResponsePair)
		Dim rseql As SIPHeader = trp.Response.GetHeader("RSEQ")
		Dim cseq As SIPHeader = trp.Response.GetHeader("CSEQ")
		If rseql IsNot Nothing And cseq IsNot Nothing Then
			Dim prack As New SIPPrackRequest(trp.Session.OriginalInvite, trp.Response)
			Dim rack As New SIPStandardHeader("RAck", String.Format("{0} {1}", rseql.Value, cseq.Value))
			prack.Headers.Add(rack)
			Dim inv As SIPInviteRequest = TryCast(trp.Session.OriginalInvite, SIPInviteRequest)
			If inv IsNot Nothing Then
				Me.CreateClientTransaction().SendRequest(inv.Auth, False, prack)
			Else
				SendRequestWithoutTransaction(trp.Session.OriginalInvite.SentTo, prack)
			End If
		End If
	End Sub

	''' <summary>
	''' A 2xx ACK is its own end-to-end exchange, so it is built from the first dialog and sent
	''' over UDP with no transaction. The session must have at least one dialog.
	''' </summary>
	Public Sub SendSuccessAck(ByVal session As SIPSession, ByVal response As SIPResponse, ByVal destination As IPEndPoint, ByVal via As IPEndPoint)
		'There is no transaction for this response as It'S a 200 OK

		Dim ack As New SIPAckRequest(session.Dialogs(0), response, session.Dialogs(0).Request.ContactHeader, SIPTransport.TransportProtocol.UDP, via, True)

		Me.SendRequestWithoutTransaction(destination, ack)
	End Sub

	'<summary>
	'When a Leg responds to an INVITE then we can assume a key to the SIPSession
	'This might happen before the session itself is 'ended' due to thread races
	'</summary>
	'<param name="state"></param>
	Private Sub waitForSessionToBeCreated(ByVal state As Object)
		' Polls every 50 ms for up to one second, about 20 lookups, because the session may be
		' registered after its response arrives. Exceptions are logged, not rethrown, since an
		' unhandled exception on a pool thread ends the process.
		Try
			Dim trp As TransactionResponsePair = DirectCast(state, TransactionResponsePair)
			Dim session As SIPSession = Nothing
			Dim giveupAt As DateTime = Now.AddSeconds(1)

			While session Is Nothing AndAlso giveupAt > Now
				session = Me.FindSessionMatchRequest(trp.Transaction.Request)

				If session IsNot Nothing Then
					Exit While
				End If
				Thread.Sleep(50)
			End While

			If session IsNot Nothing Then
				If trp.Response.StatusCode >= 300 Then
					Dim reason As String

					If (trp.Response.StatusCode <> SIPResponse.ResponseStatusCodes.RequestTerminated) Then
						reason = trp.Response.ReasonPhrase
					Else
						reason = ""
						'Just go quietly into the night
					End If

					' A failed re-INVITE leaves the existing call in place, so the session is
					' neither cancelled nor removed.
					If TypeOf trp.Transaction.Request Is SIPReinviteRequest Then Return

					'There was an error - stop the Session 
					session.OnSessionCancelled(reason)

					SyncLock Me.SIPSessionsLock
						Me.SIPSessions.Remove(session)
					End SyncLock

					Return
				End If

				' Remote SDP is stored only for an SDP content type (any case) with a
				' non-empty body. Otherwise a warning is logged and processing continues.
				If String.Equals(trp.Response.ContentType, "application/sdp", StringComparison.InvariantCultureIgnoreCase) _
					AndAlso Not String.IsNullOrEmpty(trp.Response.Body) Then

					session.RemoteSDPBody = trp.Response.Body

				Else
					SIPClient.Log.WriteWarning("Unknown content type - " + trp.Response.ContentType)
				End If

				' The response's To tag becomes the dialog's remote tag for all later
				' matching.
				session.Dialogs(0).RemoteRecipient.Tag = trp.Response.ToHeader.Tag
				' Only 180 or 183 with SDP give an early dialog. Every other response reaching
				' here establishes it.
				If (trp.Response.StatusCode = SIPResponse.ResponseStatusCodes.SessionProgress OrElse trp.Response.StatusCode = SIPResponse.ResponseStatusCodes.Ringing) _
					AndAlso trp.Response.ContentType = "application/sdp" Then
					session.Dialogs(0).State = SIPDialog.DialogState.early
				Else
					session.Dialogs(0).State = SIPDialog.DialogState.established
				End If

				' A Contact whose text contains "tls" anywhere leaves the target URI
				' unchanged.
				If trp.Response.ContactHeader IsNot Nothing AndAlso Not trp.Response.ContactHeader.ToString().Contains("tls") Then
					session.Dialogs(0).TargetUri = trp.Response.ContactHeader.Uri
				End If

				If TypeOf trp.Transaction.Request Is SIPInviteRequest Then
					Dim records As List(Of SIPHeader) = trp.Response.RecordRouteHeaders
					If session.Direction = SIPSession.requestDirection.sent Then
						' For sessions this side started, the route set is the Record-Route
						' list in reverse order, as RFC 3261 requires of the caller.
						records.Reverse()
					End If

					session.Dialogs(0).Routes = records
				End If

				' No ACK is sent for an early dialog. The Via comes from the last response, or
				' from the request when that has none.
				If session.Dialogs(0).State <> SIPDialog.DialogState.early Then
					Dim via As SIPViaHeader = Nothing
					If trp.Transaction.LastResponse IsNot Nothing AndAlso trp.Transaction.LastResponse.FirstVia IsNot Nothing Then
						via = trp.Transaction.LastResponse.FirstVia
					End If

					If via Is Nothing AndAlso trp.Transaction.Request.FirstVia IsNot Nothing Then
						via = trp.Transaction.Request.FirstVia
					End If

					Me.SendSuccessAck(session, trp.Response, trp.Transaction.Destination, via.EndPoint)
				End If

				' Raised for early dialogs as well as established ones.
				session.OnSessionEstablished(trp.Response.Body)

			Else
				If trp.Response.StatusCode >= 300 Then
					SIPClient.Log.WriteLine("SIPTransactionLayer.ProcessResponse - no session matched for response {0}", trp.Response.StatusCode)
				Else
					SIPClient.Log.WriteWarning("SIPTransactionLayer.ProcessResponse - no session matched for response - {0}", trp.Response.GetMessage())

				End If
			End If
		Catch ex As Exception
			SIPClient.Log.WriteError("WaitForSessionToBeCreated - {0}", ex.ToString())
		End Try
	End Sub

	'<summary>
	'Attempt to find the SIPSession that corresponds to a particular request
	'</summary>
	'<param name="request"></param>
	'<returns></returns>
	Public Function FindSessionMatchRequest(ByVal request As SIPRequest) As SIPSession
		SyncLock Me.SIPSessionsLock
			For Each session As SIPSession In Me.SIPSessions
				' A session matches if its original INVITE is this very request. It also
				' matches if the Call-ID is equal and any one of the four tag pairings agrees.
				' The first match wins.
				If session.OriginalInvite IsNot request AndAlso (session.OriginalInvite.CallIdHeader.Value <> request.CallIdHeader.Value OrElse (session.Dialogs(0).RemoteRecipient.Tag <> request.ToHeader.Tag AndAlso session.Dialogs(0).LocalRecipient.Tag <> request.FromHeader.Tag AndAlso session.Dialogs(0).RemoteRecipient.Tag <> request.FromHeader.Tag AndAlso session.Dialogs(0).LocalRecipient.Tag <> request.ToHeader.Tag)) Then
					Continue For
				End If

				Return session
			Next

		End SyncLock

		Return Nothing
	End Function

	'<summary>
	'Finds a known session that corresponds 
	'</summary>
	'<param name="request"></param>
	'<returns></returns>
	Public Function FindSession(ByVal request As SIPRequest) As SIPSession
		SyncLock Me.SIPSessionsLock
			For Each session As SIPSession In Me.SIPSessions
				Dim dialog As SIPDialog = session.Dialogs(0)
				If dialog.CallId = request.CallIdHeader.Value AndAlso ((dialog.LocalRecipient.Tag = request.ToHeader.Tag AndAlso dialog.RemoteRecipient.Tag = request.FromHeader.Tag) OrElse (dialog.RemoteRecipient.Tag = request.ToHeader.Tag AndAlso dialog.LocalRecipient.Tag = request.FromHeader.Tag)) Then
					Return session
				End If
			Next

		End SyncLock
		Return Nothing

	End Function

	'<summary>
	'Locate a SIPDialog matching a particular request
	'</summary>
	'<param name="request"></param>
	'<returns></returns>
	Public Function FindDialog(ByVal request As SIPRequest) As SIPDialog
		SyncLock Me.SIPSessionsLock
			For Each session As SIPSession In Me.SIPSessions
				For Each dialog As SIPDialog In session.Dialogs
					' Matches only when the remote tag equals From and the local tag equals
					' To, that is, a request sent by the remote party. All dialogs of all
					' sessions are searched.
					If dialog.CallId = request.CallIdHeader.Value AndAlso dialog.LocalRecipient.Tag = request.ToHeader.Tag AndAlso dialog.RemoteRecipient.Tag = request.FromHeader.Tag Then
						Return dialog
					End If
				Next
			Next

		End SyncLock

		Return Nothing
	End Function

	Private Sub handleSIPRequest(ByVal request As SIPRequest, ByVal endPoint As IPEndPoint)
		If request.CallIdHeader IsNot Nothing Then
			SIPClient.Log.WriteLine(String.Format("Request received: {0} - {1} {2}", request.Method, request.RequestUri, request.CallIdHeader.Value))
		Else
			SIPClient.Log.WriteLine(String.Format("Request received: {0} - {1}", request.Method, request.RequestUri))
		End If

		' Raised on the transport's receive thread, so handlers run before the next datagram
		' is processed.
		RaiseEvent RequestReceived(Me, New RequestReceivedEventArgs(request, endPoint))
	End Sub

	'<summary>
	'Checks for unconfirmed trnasactions that are still in the list - once termination is complete, then the
	'transaction will remove itself from this list.
	'</summary>
	'<param name="sender"></param>
	'<param name="e"></param>
	Private Sub OnTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _Timer.Elapsed
		Static keepAliveElapsed As Integer
		Try
			If Not Me.keepAliveEndPoint Is Nothing Then
				If keepAliveElapsed > Me.UdpKeepAliveInterval * 1000 Then
					keepAliveElapsed = 0
					Me.sendUdpKeepAlive()
				End If
				keepAliveElapsed += _Timer.Interval
			End If

			Dim trans As SIPTransaction

			' Iterates over a snapshot, so purgeTransaction can remove entries during the
			' loop. Finished transactions go after one minute, and all others after one hour
			' of no state change.
			For Each trans In Me.transactions.ToArray()
				Select Case trans.State
					Case SIPTransaction.TransactionState.Completed, SIPTransaction.TransactionState.Terminated, SIPTransaction.TransactionState.Cancelled
						'Destroy completed transactions after one minute just in case any stragglers are causing problems
						If trans.StateChangedTime < Now.AddMinutes(-1) Then

							'The purge will eventually clean these down
							Me.purgeTransaction(trans)
						End If
					Case Else
						'Purge stuck transactions after one hour to prevent leaks 
						If trans.StateChangedTime < Now.AddHours(-1) Then
							Me.purgeTransaction(trans)
						End If
				End Select
			Next
		Catch ex As Exception
			SIPClient.Log.WriteError(ex.ToString())
		End Try
	End Sub


	Public UdpKeepAliveInterval As Integer = 30

	Private Sub sendUdpKeepAlive()
		SIPClient.Log.WriteVerbose("Sending UDP NAT keep alive to {0}", keepAliveEndPoint)

		' Sends the same CR LF CR LF that the receive side recognises as a keep-alive.
		Me._UdpTransport.SendPacket(System.Text.Encoding.UTF8.GetBytes(Chr(&HD) & Chr(&HA) & Chr(&HD) & Chr(&HA)), keepAliveEndPoint)

	End Sub

	'<summary>
	'Sends a SIPRequest to a particular destination out of transaction
	'</summary>
	'<param name="destination"></param>
	'<param name="request"></param>
	Public Sub SendRequestWithoutTransaction(ByVal destination As IPEndPoint, ByVal request As SIPRequest)
		' Always encoded as UTF-8 and always sent over UDP, even when a TCP transport exists.
		' At log level 4 and above the whole message is logged.
		Dim reqData As String = request.GetMessage()
		Dim out_buff As Byte() = System.Text.Encoding.UTF8.GetBytes(reqData)

		If SIPClient.Log.Level >= 4 Then
			SIPClient.Log.WriteVerbose(String.Format("Sending out of transaction request to {0}: {2}", destination.ToString(), Now, reqData))
		Else
			SIPClient.Log.WriteLine(String.Format("Sending out of transaction request to {0}: {2} {3} - {4},{5},{6}", destination.ToString(), Now, request.Method, request.RequestUri, request.CallIdHeader.Value, request.FromHeader.Tag, request.ToHeader.Tag))
		End If

		Me._UdpTransport.SendPacket(out_buff, destination)
	End Sub

	'<summary>
	'Transaction layer is made aware of the particular sessions that are ongoing
	'</summary>
	'<param name="session"></param>
	Public Sub AddSession(ByVal session As SIPSession)
		' A deferred PRACK is taken before the session is added. It is sent on the thread pool
		' with this session attached.
		If SendPrack Then
			SendPrack = False
			PrackTrp.Session = session

			ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf sendPrackRequest), PrackTrp)

			PrackTrp = Nothing
		End If

		SyncLock Me.SIPSessionsLock
			Me.SIPSessions.Add(session)
			' Both handlers take the session off the list when it is cancelled or ended, so
			' finished sessions do not linger.
			AddHandler session.SessionCancelled, New EventHandler(AddressOf sessionCancelledOrEnded)
			AddHandler session.SessionEnded, New EventHandler(AddressOf sessionCancelledOrEnded)
		End SyncLock

	End Sub

	'<summary>
	'Aggressively help to purge terminated/abandoned sessions which may otherwise be left around
	'</summary>
	'<param name="sender"></param>
	'<param name="e"></param>
	Private Sub sessionCancelledOrEnded(ByVal sender As Object, ByVal e As EventArgs)
		Dim session As SIPSession = DirectCast(sender, SIPSession)

		SyncLock Me.SIPSessionsLock
			Me.SIPSessions.Remove(session)
			' Removal works with a new delegate because delegates compare equal by target and
			' method.
			RemoveHandler session.SessionCancelled, New EventHandler(AddressOf sessionCancelledOrEnded)
			RemoveHandler session.SessionEnded, New EventHandler(AddressOf sessionCancelledOrEnded)
		End SyncLock

	End Sub

	'<summary>
	'Probably not worth supporting RPORT in new VOIP enabled applicaitons as port blocking is much way these days, but
	'for backwards compat it is an option
	'</summary>
	Public Property RPort() As Boolean
		Get
			Return Me._RPort
		End Get
		Set(ByVal value As Boolean)
			Me._RPort = value
		End Set
	End Property

	'<summary>
	'Final removal of a transaction from the current list
	'</summary>
	'<param name="trans"></param>
	Friend Sub purgeTransaction(ByVal trans As SIPTransaction)
		Try
			SyncLock Me.transactionsLock
				' The Contains test means a second purge of the same transaction does nothing.
				If Me.transactions.Contains(trans) Then
					SIPClient.Log.WriteLine("SIPTransactionLayer - {0} - removing from transactions collection (state = {1}, lastStateChangeTime = {2})", trans.ToString(), trans.State.ToString(), trans.StateChangedTime)
					Me.transactions.Remove(trans)
				End If
			End SyncLock
		Catch ex As Exception
			SIPClient.Log.WriteError(ex.ToString())
		End Try

	End Sub

End Class
