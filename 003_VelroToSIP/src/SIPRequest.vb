Imports System.Net

''' <summary>
''' A SIP request: the method and request URI of its first line, over the headers and body of
''' <see cref="SIPMessage"/>.
''' </summary>
Public Class SIPRequest
    Inherits SIPMessage

    Public Enum RequestMethod
        Invite
        Ack
        Bye
        Cancel
        Register
        Options
        Info
        Update
        Prack
        Refer
        Message
        Notify
    End Enum

    Public Property Method As RequestMethod
    Public Property RequestUri As Uri
    ''' <summary>Where the request was sent; set by the transaction that sends it.</summary>
    Public Property SentTo As IPEndPoint
    ''' <summary>Where a received request came from.</summary>
    Public Property ReceivedFrom As IPEndPoint

    Public Sub New(ByVal method As RequestMethod, ByVal requestUri As Uri)
        Me.Method = method
        Me.RequestUri = requestUri
    End Sub

    ''' <summary>
    ''' A request that starts a transaction outside a dialog: Via (with rport when asked),
    ''' Max-Forwards, From, To, Call-ID and CSeq.
    ''' </summary>
    Public Sub New(ByVal method As RequestMethod, ByVal protocol As SIPTransport.TransportProtocol, ByVal contactEp As IPEndPoint, ByVal requestUri As Uri,
                   ByVal fromHeader As SIPContactHeader, ByVal toHeader As SIPContactHeader, ByVal viaBranch As String, ByVal callId As String,
                   ByVal sequenceNumber As Integer, ByVal rport As Boolean)
        Me.New(method, requestUri)
        Headers.Add(If(rport, New SIPViaHeader(protocol, contactEp, viaBranch, "rport"), New SIPViaHeader(protocol, contactEp, viaBranch)))
        Headers.Add(New SIPStandardHeader("Max-Forwards", CStr(SIPHeader.MAX_FORWARDS)))
        Headers.Add(fromHeader)
        Headers.Add(toHeader)
        Headers.Add(New SIPStandardHeader("Call-ID", callId))
        Headers.Add(New SIPCallSequenceHeader(sequenceNumber, method))
    End Sub

    ''' <summary>
    ''' A request inside a dialog: From and To from the dialog's local and remote parties (with
    ''' their tags), its Call-ID, the given CSeq and Contact. The caller adds the Via.
    ''' </summary>
    Public Sub New(ByVal method As RequestMethod, ByVal requestUri As Uri, ByVal dialog As SIPDialog, ByVal contact As SIPContactHeader, ByVal sequenceNumber As Integer)
        Me.New(method, requestUri)
        Headers.Add(New SIPStandardHeader("Max-Forwards", CStr(SIPHeader.MAX_FORWARDS)))
        Headers.Add(New SIPContactHeader("From", dialog.LocalRecipient.Value))
        Headers.Add(New SIPContactHeader("To", dialog.RemoteRecipient.Value))
        Headers.Add(New SIPStandardHeader("Call-ID", dialog.CallId))
        Headers.Add(New SIPCallSequenceHeader(sequenceNumber, method))
        If contact IsNot Nothing Then Headers.Add(contact)
    End Sub

    Public Overrides Function GetMessage() As String
        Return String.Format("{0} {1} {2}", MethodName(Method), RequestUri.OriginalString, SIPHeader.SIPVersion) & ControlChars.CrLf & MyBase.GetMessage()
    End Function

    ''' <summary>The method as written on the wire, e.g. INVITE.</summary>
    Public Shared Function MethodName(ByVal method As RequestMethod) As String
        Return method.ToString().ToUpperInvariant()
    End Function

    Public Shared Function ParseMethod(ByVal name As String) As RequestMethod
        Return DirectCast([Enum].Parse(GetType(RequestMethod), name.Trim(), True), RequestMethod)
    End Function

    ''' <summary>A new random token for a branch, tag or Call-ID.</summary>
    Public Shared Function NewId() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 16)
    End Function

    ''' <summary>
    ''' Parses a received request into the class for its method (INVITE, ACK, REGISTER, OPTIONS,
    ''' REFER, PRACK and MESSAGE have their own; the others are plain requests).
    ''' </summary>
    Public Shared Function GetRequest(ByVal text As String, ByVal receivedFrom As IPEndPoint) As SIPRequest
        Dim firstLine As String = text.Substring(0, text.IndexOf(ControlChars.Lf)).Trim()
        Dim parts As String() = firstLine.Split(" "c)
        Dim method As RequestMethod = ParseMethod(parts(0))
        Dim uri As New Uri(parts(1))
        Dim request As SIPRequest
        Select Case method
            Case RequestMethod.Invite : request = New SIPInviteRequest(uri)
            Case RequestMethod.Ack : request = New SIPAckRequest(uri)
            Case RequestMethod.Register : request = New SIPRegisterRequest(uri)
            Case RequestMethod.Options : request = New SIPOptionsRequest(uri)
            Case RequestMethod.Refer : request = New SIPReferRequest(uri)
            Case RequestMethod.Prack : request = New SIPPrackRequest(uri)
            Case RequestMethod.Message : request = New SIPMessageRequest(uri)
            Case Else : request = New SIPRequest(method, uri)
        End Select
        request.Parse(text)
        request.ReceivedFrom = receivedFrom
        Return request
    End Function

    ''' <summary>
    ''' A copy of this request to send again after a 401 or 407 challenge: a new Via branch, the
    ''' next CSeq and the digest answer to the challenge; everything else stays.
    ''' </summary>
    Friend Function Authenticated(ByVal challenge As SIPResponse, ByVal auth As SIPAuthenticationDetails) As SIPRequest
        Dim copy As SIPRequest = If(TypeOf Me Is SIPInviteRequest, New SIPInviteRequest(RequestUri) With {.Auth = auth}, New SIPRequest(Method, RequestUri))
        Dim via As SIPViaHeader = FirstVia
        copy.Headers.Add(New SIPViaHeader(String.Format("{0}/{1} {2};branch=z9hG4bK{3}", SIPHeader.SIPVersion, via.Protocol, via.Value.Split(" "c, ";"c)(1), NewId()) & If(via.Value.Contains(";rport"), ";rport", "")))
        For Each header As SIPHeader In Headers
            Select Case header.Name.ToLowerInvariant()
                Case "via", "authorization", "proxy-authorization"
                Case "cseq" : copy.Headers.Add(New SIPCallSequenceHeader(CSeqHeader.Sequence + 1, Method))
                Case Else : copy.Headers.Add(header)
            End Select
        Next
        copy.Headers.Add(auth.GetAuthorization(challenge, Method, RequestUri))
        copy.ContentType = ContentType
        copy.Body = Body
        Return copy
    End Function
End Class
