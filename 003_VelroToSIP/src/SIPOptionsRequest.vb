''' <summary>
''' This class represents a SIP OPTIONS request.
''' </summary>
Public Class SIPOptionsRequest
    Inherits SIPRequest

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal requestUri As Uri)
        ' Leaves all headers to the caller.
        MyBase.New(RequestMethod.Options, requestUri)
    End Sub

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal protocol As SIPTransport.TransportProtocol, ByVal contactEp As System.Net.IPEndPoint, ByVal displayName As String, ByVal userName As String, ByVal domainName As String, ByVal fromUri As Uri, ByVal fromTag As String, ByVal toUri As Uri, ByVal viaBranch As String, ByVal callId As String, ByVal sequenceNumber As Integer, ByVal rport As Boolean)
        ' The Request-URI is sip: plus domainName, so example.org gives sip:example.org; fromUri
        ' and fromTag are used as given, and To carries toUri with no name or tag.
        MyBase.New(RequestMethod.Options, protocol, contactEp, New Uri(String.Format("sip:{0}", domainName)), New SIPContactHeader("From", displayName, fromUri, fromTag), New SIPContactHeader("To", Nothing, toUri, Nothing), viaBranch, callId, sequenceNumber, rport)
        ' Contact combines userName and the contact endpoint in the same form as the INVITE and
        ' REGISTER builders.
        Headers.Add(New SIPContactHeader("Contact", String.Format("<sip:{0}@{1}>", userName, contactEp.ToString())))
    End Sub

End Class
