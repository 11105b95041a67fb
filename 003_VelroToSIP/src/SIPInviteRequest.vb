''' <summary>
''' Represents SIP INVITE request.
''' </summary>
Public Class SIPInviteRequest
    Inherits SIPRequest

    ''' <summary>
    ''' Set from outside this class; neither constructor assigns it.
    ''' </summary>
    Friend Auth As SIPAuthenticationDetails

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(requestUri As Uri, protocol As SIPTransport.TransportProtocol, username As String, contactEp As Net.IPEndPoint, fromHeader As SIPContactHeader, toHeader As SIPContactHeader, viaBranch As String, callId As String, sequenceNumber As Integer, rport As Boolean)
        MyBase.New(RequestMethod.Invite, protocol, contactEp, requestUri, fromHeader, toHeader, viaBranch, callId, sequenceNumber, rport)
        Headers.Add(New SIPContactHeader("Contact", String.Format("<sip:{0}@{1}>", username, contactEp.ToString())))
        ' Advertises reliable provisional responses, which are answered with the PRACK requests
        ' built by SIPPrackRequest.
        Headers.Add(New SIPStandardHeader("Supported", "100rel"))
    End Sub

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(requestUri As Uri)
        ' Leaves all headers to the caller.
        MyBase.New(RequestMethod.Invite, requestUri)
    End Sub
End Class
