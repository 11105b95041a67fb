Imports System.Threading
Imports VelroTo.Common

''' <summary>
''' Represents a transaction (anything from client to server) 
''' </summary>
Public Class SIPTransaction

    ''' <summary>
    ''' Original request
    ''' </summary>
    ''' <remarks></remarks>
    Private _Request As SIPRequest

    ''' <summary>
    ''' Where the request was sent
    ''' </summary>
    ''' <remarks></remarks>
    Private _Destination As System.Net.IPEndPoint

    ''' <summary>
    ''' Set to true when we no longer need to retry the request
    ''' </summary>
    ''' <remarks></remarks>
    Private _Aborted As Boolean

    ''' <summary>
    ''' Used to signal that we need to stop waiting for a response
    ''' </summary>
    ''' <remarks></remarks>
    Private _ReceivedResponse As New AutoResetEvent(False)

    ''' <summary>
    ''' Keeps a refernece to the responses received
    ''' </summary>
    ''' <remarks></remarks>
    Private _Responses As New List(Of SIPResponse)

    ''' <summary>
    ''' The parent transport
    ''' </summary>
    ''' <remarks></remarks>
    Private _Transport As SIPTransport

    ''' <summary>
    ''' Store last state
    ''' </summary>
    ''' <remarks></remarks>
    Private _State As TransactionState

    ''' <summary>
    ''' Define the current state for the transaction - when this changes the state changed timestamp
    ''' is updated
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property State() As TransactionState
        Get
            Return _State
        End Get
        Set(ByVal value As TransactionState)
            _State = value
            _StateChangedTime = Now
        End Set
    End Property

    ''' <summary>
    ''' Timeout when requests don't get a response - keeps component from 'locking' when a response is never
    ''' received.
    ''' </summary>
    ''' <remarks></remarks>
    Private _StateChangedTime As DateTime = Now

    ''' <summary>
    ''' The last time the state changed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property StateChangedTime() As DateTime
        Get
            Return _StateChangedTime
        End Get
    End Property

    ''' <summary>
    ''' Used to signal that a response has been received
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ResponseReceived As EventHandler

    ''' <summary>
    ''' Create a new instance
    ''' </summary>
    ''' <param name="ua"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal ua As SIPTransport)
        _Transport = ua
    End Sub

    ''' <summary>
    ''' Create an instance with an initial state
    ''' </summary>
    ''' <param name="ua"></param>
    ''' <param name="request"></param>
    ''' <param name="state"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal ua As SIPTransport, ByVal request As SIPRequest, ByVal state As TransactionState)
        _Transport = ua
        _Request = request
        Me.State = state
    End Sub

    ''' <summary>
    ''' State in process of a transaction, at any time during it's lifetime
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TransactionState
        none
        active
        provisional
        completed
        unknown
        terminated
        cancelled
    End Enum

    ''' <summary>
    ''' Send a request -  can be overridden to customise how the destination is determined, but must call this to
    ''' send the request, returning the response when we finally get one back, or nothing if we fail
    ''' </summary>
    ''' <param name="auth">Current authentication, including dns server information</param>
    ''' <param name="viaProxy">Shows if the sending agent is sending via a proxy, or the final destination (true = proxy, false = final)</param>
    ''' <param name="request">The request that's to be sent</param>
    ''' <returns>The response from the server (or Nothing if we'an terminated the call)</returns>
    ''' <remarks>Should be called by SendRequest function in the SIPAgent when overriding - doesn't do any
    ''' other checks, but does start retries with increasing intervals until a provisional or final response 
    ''' is received, or is intervally cancelled via Abort</remarks>
    Public Function SendRequest(ByVal auth As SIPAuthenticationDetails, ByVal viaProxy As Boolean, ByVal request As SIPRequest) As SIPResponse
        ' ==============================================================================
        '   Function    : SendRequest
        '
        ' Description   : 
        '
        '   Outline     : Send the request and resend at the required interval/s until
        '                 we get a provisional response that satisifies the request.
        '
        ' Parameters    : See comments for parameters
        '
        ' Return Values : See comments for parameters .. Returns type and value
        '
        ' Remarks       : 
        ' ==============================================================================

        Dim SendTo As System.Net.IPEndPoint

        ' ==============================================================================
        '   Work out where to send the request.
        ' ==============================================================================

        Dim Route As SIPHeader = request.FirstRouteHeader
        If (Not (Route) Is Nothing) AndAlso Not (CType(Route, SIPRouteHeader).IsLooseRouter) Then

            SendTo = auth.GetDestination(request.RequestUri, False)

        ElseIf Route Is Nothing Then

            SendTo = auth.GetDestination(request.RequestUri, False)

        Else

            SendTo = auth.GetDestination(CType(Route, SIPRouteHeader).Uri, False)

        End If
        _Request = request
        _Destination = SendTo
        _Request.SentTo = SendTo

        ' ==============================================================================
        '   Get the message to send
        ' ==============================================================================

        Dim message As String = request.GetMessage
        Dim sendBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(message)

        ' ==============================================================================
        '   Prepare for response
        ' ==============================================================================

        _ReceivedResponse.Reset()
        If (request.Method = SIP.SIPRequest.RequestMethod.Invite) Then
            Me.State = TransactionState.active
        Else
            Me.State = TransactionState.active
        End If

        If _Transport.UnreliableTransport Then
            Dim Interval As Integer = SIPTransport.T1 ' Start delay at T1 which is 500 ms as default

            ' ==============================================================================
            '   As long as we haven't timed out and we aren't processing an invite (which must
            '   be received within 32 seconds with no provisional response) then resend periodically
            '   (using T1 then T1 * 2 for rest pause)
            ' ==============================================================================

            Dim Signalled As Boolean
            Dim WaitedMax As Integer
            Dim TryCount As Integer
            Do While (WaitedMax < SIPTransport.TMax)

                ' ==============================================================================
                '   If we are aborting then return nothing
                ' ==============================================================================

                If Aborted OrElse (TryCount >= 5) Then
                    Return Nothing
                End If

                ' ==============================================================================
                '   Send the request 
                ' ==============================================================================

                WaitedMax += Interval

                If Not (Signalled) Then

                    ' ==============================================================================
                    '   Resend on timeout - just assume it doesn't get to the agent
                    ' ==============================================================================

                    TryCount += 1
                    If (SIPClient.Log.Level >= TraceLevel.Verbose) Then
                        SIPClient.Log.WriteVerbose(String.Format("Sending request to {0} (try {1}, size {3}): " & vbCrLf & "{2}", SendTo.ToString, TryCount, message, sendBytes.Length))
                    Else
                        SIPClient.Log.WriteLine(String.Format("Sending request to {0} (try {1}, size {7}): {2} {3} - {4},{5},{6}", SendTo, TryCount, request.Method, request.RequestUri, request.CallIdHeader.Value, request.FromHeader.Value, request.ToHeader.Value, sendBytes.Length))
                    End If
                    _Transport.SendPacket(sendBytes, SendTo)

                End If

                ' ==============================================================================
                '   Wait for a response or timeout if nothing arrives. If nothing was
                '   received after the first try then we should still wait the full interval for
                '   any response.
                ' ==============================================================================

                If Not (Signalled) Then
                    Signalled = _ReceivedResponse.WaitOne(Interval, False)
                Else
                    _ReceivedResponse.WaitOne(Interval, False)
                End If

                If (Me.State = TransactionState.terminated) Then
                    Return Nothing
                End If

                If (Me.State > TransactionState.active) Then

                    ' ==============================================================================
                    '   Once a response has arrived send back the last one (note if we got here without
                    '   any responses, an empty response list is OK.)
                    ' ==============================================================================

                    If _Responses.Count > 0 Then
                        Return _Responses(_Responses.Count - 1)
                    Else
                        Return Nothing
                    End If

                ElseIf request.Method = SIPRequest.RequestMethod.Invite Then

                    ' ==============================================================================
                    '   For an initial invite then keep resending until we get a response
                    ' ==============================================================================

                    Interval *= 2

                Else

                    ' ==============================================================================
                    '   For a non-invite do the exponential backoff for retx
                    ' ==============================================================================

                    Interval = Math.Min((Interval * 2), SIPTransport.T2)

                End If

            Loop

        Else

            ' ==============================================================================
            '   If reliable then send the message once and wait for a response or timeout - timeout
            '   is 64 * t1
            ' ==============================================================================

            SIPClient.Log.WriteLine(String.Format("Sending request to {0}: " & vbCrLf & "{2}", SendTo.ToString, Now, message))
            _Transport.SendPacket(sendBytes, SendTo)
            Dim Signalled As Boolean = _ReceivedResponse.WaitOne(SIPTransport.TMax, False)
            If (Signalled) Then
                If (request.Method = SIP.SIPRequest.RequestMethod.Invite) Then
                    ' Invites get a provisional response
                    If (Me.State > TransactionState.none) Then
                        Return _Responses(_Responses.Count - 1)
                    End If
                Else
                    If (Me.State > TransactionState.active) Then
                        Return _Responses(_Responses.Count - 1)
                    End If
                End If
            End If

        End If
        State = TransactionState.unknown
        Return Nothing

    End Function

    ''' <summary>
    ''' Send a request -  can be overridden to customise how the destination is determined, but must call this to
    ''' send the request, returning the response when we finally get one back, or nothing if we fail
    ''' </summary>
    ''' <param name="auth">Current authentication, including dns server information</param>
    ''' <param name="viaProxy">Shows if the sending agent is sending via a proxy, or the final destination (true = proxy, false = final)</param>
    ''' <param name="request">The request that's to be sent</param>
    ''' <returns>The response from the server (or Nothing if we'an terminated the call)</returns>
    ''' <remarks>Should be called by SendRequest function in the SIPAgent when overriding</remarks>
    Public Function SendRequestNoRetry(ByVal auth As SIPAuthenticationDetails, ByVal viaProxy As Boolean, ByVal request As SIPRequest) As SIPResponse
        ' ==============================================================================
        '   Function    : SendRequestNoRetry
        '
        ' Description   : 
        '
        '   Outline     : Send the request once and wait for a response that
        '                 satisifies the request.
        '
        ' Parameters    : See comments for parameters
        '
        ' Return Values : See comments for parameters .. Returns type and value
        '
        ' Remarks       : 
        ' ==============================================================================

        Dim SendTo As System.Net.IPEndPoint

        ' ==============================================================================
        '   Work out where to send the request.
        ' ==============================================================================

        Dim Route As SIPHeader = request.FirstRouteHeader
        If (Not (Route) Is Nothing) AndAlso Not (CType(Route, SIPRouteHeader).IsLooseRouter) Then

            SendTo = auth.GetDestination(request.RequestUri, False)

        ElseIf Route Is Nothing Then

            SendTo = auth.GetDestination(request.RequestUri, False)

        Else

            SendTo = auth.GetDestination(CType(Route, SIPRouteHeader).Uri, False)

        End If
        _Request = request
        _Destination = SendTo
        _Request.SentTo = SendTo

        ' ==============================================================================
        '   Get the message to send
        ' ==============================================================================

        Dim message As String = request.GetMessage
        Dim sendBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(message)

        ' ==============================================================================
        '   Prepare for response
        ' ==============================================================================

        _ReceivedResponse.Reset()
        If (request.Method = SIP.SIPRequest.RequestMethod.Invite) Then
            Me.State = TransactionState.active
        Else
            Me.State = TransactionState.active
        End If

        ' ==============================================================================
        '   Send the message once and wait up to 3 seconds for a response
        ' ==============================================================================

        SIPClient.Log.WriteVerbose(String.Format("Sending request (without retry) to {0}: " & vbCrLf & "{2}", SendTo.ToString, Now, message))
        If (SIPClient.Log.Level >= TraceLevel.Verbose) Then
            SIPClient.Log.WriteVerbose(String.Format("Sending request (without retry) to {0} (size {2}): " & vbCrLf & "{1}", SendTo.ToString, message, sendBytes.Length))
        Else
            SIPClient.Log.WriteLine(String.Format("Sending request (without retry) to {0} (size {6}): {1} {2} - {3},{4},{5}", SendTo, request.Method, request.RequestUri, request.CallIdHeader.Value, request.FromHeader.Value, request.ToHeader.Value, sendBytes.Length))
        End If

        _Transport.SendPacket(sendBytes, SendTo)
        Dim Signalled As Boolean = _ReceivedResponse.WaitOne(3000, False)
        If (Signalled) Then
            If (request.Method = SIP.SIPRequest.RequestMethod.Invite) Then
                ' Invites get a provisional response
                If (Me.State > TransactionState.none) Then
                    Return _Responses(_Responses.Count - 1)
                End If
            Else
                If (Me.State > TransactionState.active) Then
                    Return _Responses(_Responses.Count - 1)
                End If
            End If
        End If

        State = TransactionState.unknown
        Return Nothing

    End Function


    ''' <summary>
    ''' Call to send the response - this function can be called more than once, for example to respond
    ''' to a connection resend of an invite we've already sent an OK message for.
    ''' </summary>
    ''' <param name="response"></param>
    ''' <param name="receivedFrom"></param>
    ''' <remarks></remarks>
    Public Sub SendResponse(ByVal response As SIPResponse, ByVal receivedFrom As System.Net.IPEndPoint)
        ' ==============================================================================
        '   Function    : SendResponse
        '
        ' Description   : 
        '
        '   Outline     : .
        '
        ' Parameters    : See comments for parameters
        '
        ' Return Values : See comments for parameters .. Returns type and value
        '
        ' Remarks       : 
        ' ==============================================================================

        _Responses.Add(response)
        If (response.StatusCode <= 199) Then
            Me.State = TransactionState.provisional
        Else
            Me.State = TransactionState.completed
        End If

        ' ==============================================================================
        '   Send the response to the SEND-TO (where the request said to send the response,
        '   and where the request was sentFrom).
        ' ==============================================================================

        If (Request.FirstVia IsNot Nothing) AndAlso (Not (Request.FirstVia.Maddr) Is Nothing) Then

            Dim MaddrAddress As Net.IPAddress = Nothing
            If Not Net.IPAddress.TryParse(Request.FirstVia.Maddr, MaddrAddress) Then
                MaddrAddress = Net.Dns.GetHostAddresses(Request.FirstVia.Maddr)(0)
            End If
            response.SendTo = New Net.IPEndPoint(MaddrAddress, receivedFrom.Port)

        ElseIf (Request.FirstVia IsNot Nothing) AndAlso (Request.FirstVia.Received IsNot Nothing) Then

            response.SendTo = New Net.IPEndPoint(Net.IPAddress.Parse(Request.FirstVia.Received), receivedFrom.Port)

        Else

            response.SendTo = receivedFrom

        End If

        ' ==============================================================================
        '   Get the message to return, convert to a byte array and send that as a 
        '   UDP datagram
        ' ==============================================================================

        Dim message As String = response.GetMessage

        Dim sendBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(message)
        If (SIPClient.Log.Level >= TraceLevel.Verbose) Then
            SIPClient.Log.WriteVerbose(String.Format("Sending response to {0}: " & vbCrLf & "{2}", response.SendTo.ToString, Now, message))
        Else
            If (response.CallIdHeader IsNot Nothing) Then
                SIPClient.Log.WriteLine(String.Format("Sending response to {0}: {2} {3} {4}", response.SendTo.ToString, Now, response.StatusCode, response.ReasonPhrase, response.CallIdHeader.Value))
            Else
                SIPClient.Log.WriteLine(String.Format("Sending response to {0}: {2} {3}", response.SendTo.ToString, Now, response.StatusCode, response.ReasonPhrase))
            End If
        End If
        _Transport.SendPacket(sendBytes, response.SendTo)

    End Sub

    ''' <summary>
    ''' Called to resend the previous response if the incoming request is received again
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResendResponse()
        If (_Responses.Count > 0) Then
            SIPClient.Log.WriteLine("Resending response")
            Dim Response As SIPResponse = _Responses(_Responses.Count - 1)
            SendResponse(Response, Response.SendTo)
        Else
            SIPClient.Log.WriteWarning("Not resending response - no previous responses cached")
        End If
    End Sub

    ''' <summary>
    ''' Original request
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Request() As SIPRequest
        Get
            Return _Request
        End Get
    End Property

    ''' <summary>
    ''' Called when a response is received - can be inherited to override
    ''' </summary>
    ''' <param name="response"></param>
    ''' <remarks></remarks>
    Public Sub SignalResponseReceived(ByVal response As SIPResponse)
        _Responses.Add(response)
        If (response.Provisional) Then
            Me.State = TransactionState.provisional
        Else
            Me.State = TransactionState.completed
        End If
        _ReceivedResponse.Set()
    End Sub

    ''' <summary>
    ''' A list of responses received
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Responses() As List(Of SIPResponse)
        Get
            Return _Responses
        End Get
    End Property

    ''' <summary>
    ''' Last response if any have been received
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property LastResponse() As SIPResponse
        Get
            If Me.Responses.Count > 0 Then
                Return Me.Responses(Me.Responses.Count - 1)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Called to set where the request was sent
    ''' </summary>
    ReadOnly Property Destination() As System.Net.IPEndPoint
        Get
            Return _Destination
        End Get
    End Property

    ''' <summary>
    ''' Marks that the transaction has been aborted - i.e. then we should not try to 
    ''' resend anymore requests.
    ''' </summary>
    ReadOnly Property Aborted() As Boolean
        Get
            Return _Aborted
        End Get
    End Property

    ''' <summary>
    ''' Tells the transaction to abort, therefore releasing resources
    ''' </summary>
    Public Sub Abort()
        _Aborted = True
    End Sub

    ''' <summary>
    ''' Timer used to resend the last response periodically until stopped
    ''' </summary>
    ''' <remarks></remarks>
    Private _ResponseResendTimer As New Timers.Timer(60 * 1000)

    ''' <summary>
    ''' Stores the last response that we returned - in order to be able to repeat it on a future
    ''' retransmission - cleared when the resend timer is stopped
    ''' </summary>
    ''' <remarks></remarks>
    Private _ResendResponse As SIPResponse

    ''' <summary>
    ''' Stores the last send destination to be available if the last response needs to be set at anytime
    ''' </summary>
    ''' <remarks></remarks>
    Private _ResendResponseTo As System.Net.IPEndPoint

    ''' <summary>
    ''' Add the response to know when it can be released - the transaction can re-send this 
    ''' during this time.
    ''' </summary>
    ''' <param name="response"></param>
    ''' <param name="ipEndPoint"></param>
    ''' <remarks></remarks>
    Friend Sub StartResponseResendTimer(ByVal response As SIPResponse, ByVal ipEndPoint As System.Net.IPEndPoint)
        Try

            SIPClient.Log.WriteLine("{0} - StartResponseResendTimer", Me.ToString)
            _ResendResponse = response
            _ResendResponseTo = ipEndPoint
            AddHandler _ResponseResendTimer.Elapsed, AddressOf _ResponseResendTimer_Elapsed
            _ResponseResendTimer_Elapsed(Nothing, Nothing)

        Catch ex As Exception
            SIPClient.Log.WriteError(Me.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Called to stop the resend timer
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub StopResponseResendTimer()
        Try

            SIPClient.Log.WriteLine("{0} - StopResponseResendTimer", Me.ToString)
            RemoveHandler _ResponseResendTimer.Elapsed, AddressOf _ResponseResendTimer_Elapsed
            _ResponseResendTimer.Stop()
            _ResendResponse = Nothing
            _ResendResponseTo = Nothing

        Catch ex As Exception
            SIPClient.Log.WriteError(Me.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Resend the last response while one is stored
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _ResponseResendTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try

            Try

                ' ==============================================================================
                '   Ensure we don't try and do anything with the item when further timer events
                '   queue up due to the time it's taking to send the response.
                ' ==============================================================================

                _ResponseResendTimer.Stop()

                ' ==============================================================================
                '   If a response is stored then send it again
                ' ==============================================================================

                If (_ResendResponse IsNot Nothing) AndAlso (_ResendResponseTo IsNot Nothing) Then

                    SIPClient.Log.WriteLine("{0} - _ResponseResendTimer_Elapsed", Me.ToString)
                    SendResponse(_ResendResponse, _ResendResponseTo)

                End If

                Exit Sub
            Catch ex As Exception
                SIPClient.Log.WriteLine(ex.ToString)
                Exit Sub
            End Try

        Finally

            ' ==============================================================================
            '   Restart so it fires periodically while a response is stored.
            ' ==============================================================================

            If (_ResendResponse IsNot Nothing) AndAlso (_ResendResponseTo IsNot Nothing) Then
                _ResponseResendTimer.Start()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Overrides the default object ToString method to display useful information in the debugger
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function toString() As String
        If (_Request IsNot Nothing) AndAlso (_Request.FirstVia IsNot Nothing) Then
            Return String.Format("Transaction {0}", _Request.FirstVia.Branch)
        End If
        Return "Transaction (Empty Request)"
    End Function

End Class
