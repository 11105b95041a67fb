''' <summary>
''' This class represents a SIP MESSAGE request.
''' </summary>
Public Class SIPMessageRequest
    Inherits SIPRequest
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal requestUri As Uri)
        ' Leaves all headers to the caller.
        MyBase.New(RequestMethod.Message, requestUri)
    End Sub
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal protocol As SIPTransport.TransportProtocol, ByVal auth As SIPAuthenticationDetails, ByVal fromTag As String, ByVal toUri As Uri, ByVal viaBranch As String, ByVal callId As String, ByVal sequenceNumber As Integer, ByVal rport As Boolean)
        ' The Request-URI is the account domain, not toUri; From carries the account's display
        ' name, fully qualified user and fromTag, while To has neither name nor tag.
        MyBase.New(RequestMethod.Message, protocol, auth.ContactEndpoint, New Uri(String.Format("sip:{0}", auth.Domain)), New SIPContactHeader("From", auth.DisplayName, auth.FullyQualifiedUser, fromTag), New SIPContactHeader("To", Nothing, toUri, Nothing), viaBranch, callId, sequenceNumber, rport)
        ' Contact pairs the account user name with auth.ContactEndpoint, which SIPClientSimple
        ' fills from its contactEndpoint argument.
        Headers.Add(New SIPContactHeader("Contact", String.Format("<sip:{0}@{1}>", auth.UserName, auth.ContactEndpoint.ToString())))
    End Sub

End Class
