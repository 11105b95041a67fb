''' <summary>
''' Represents a SIP REGISTER request.
''' </summary>
Public Class SIPRegisterRequest
    Inherits SIPRequest

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal protocol As SIPTransport.TransportProtocol, ByVal contactEp As System.Net.IPEndPoint, _
                   ByVal userName As String, ByVal authId As String, ByVal domainName As String, ByVal fromUri As Uri, _
                   ByVal fromTag As String, ByVal toUri As Uri, ByVal viaBranch As String, _
                   ByVal callId As String, ByVal sequenceNumber As Integer, ByVal expiresMinutes As Integer, ByVal rport As Boolean)
        ' From carries authId as its display name, and the Request-URI is sip: plus domainName.
        MyBase.New(RequestMethod.Register, protocol, contactEp, New Uri(String.Format("sip:{0}", domainName)), New SIPContactHeader("From", authId, fromUri, fromTag), New SIPContactHeader("To", Nothing, toUri, Nothing), viaBranch, callId, sequenceNumber, rport)
        Headers.Add(New SIPContactHeader("Contact", String.Format("<sip:{0}@{1}>;expires={2};q={3:0.00}", userName, contactEp.ToString(), expiresMinutes, "0.90")))
        ' The same expiry value is also sent as a separate Expires header.
        Headers.Add(New SIPStandardHeader("Expires", CStr(expiresMinutes)))
    End Sub

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(requestUri As Uri)
        ' Leaves all headers to the caller.
        MyBase.New(RequestMethod.Register, requestUri)
    End Sub

End Class
