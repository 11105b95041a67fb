Imports System.Net
Imports System.Security.Cryptography

''' <summary>
''' One account: who we are (display name, user, domain), the credentials for digest
''' authentication, the proxy that requests go to and the endpoint we give as Contact.
''' </summary>
Public Class SIPAuthenticationDetails

    Public Sub New(ByVal displayName As String, ByVal userName As String, ByVal authId As String, ByVal password As String, ByVal domain As String,
                   ByVal sipProxy As IPEndPoint, ByVal contact As IPEndPoint)
        Me.DisplayName = displayName
        Me.UserName = userName
        Me.AuthId = authId
        Me.Password = password
        Me.Domain = domain
        Me.SipProxy = sipProxy
        ContactEndpoint = contact
    End Sub

    Public Property DisplayName As String
    Public Property UserName As String
    Public Property AuthId As String
    Public Property Password As String
    Public Property Domain As String
    Public Property SipProxy As IPEndPoint
    Public Property ContactEndpoint As IPEndPoint
    ''' <summary>When set, a request whose URI names an IP address goes straight there instead of to the proxy.</summary>
    Public Property AllowDirect As Boolean
    Public Property AutoAnswerSeconds As Integer

    Public ReadOnly Property FullyQualifiedUser As Uri
        Get
            Return New Uri(String.Format("sip:{0}@{1}", UserName, Domain))
        End Get
    End Property

    ''' <summary>The proxy, or with AllowDirect the address and port (5060 by default) in the URI.</summary>
    Public Function GetDestination(ByVal uri As Uri, ByVal viaProxy As Boolean) As IPEndPoint
        Dim address As IPAddress = Nothing
        If AllowDirect AndAlso Not viaProxy AndAlso IPAddress.TryParse(uri.Host, address) Then
            Return New IPEndPoint(address, If(uri.Port > 0, uri.Port, 5060))
        End If
        Return SipProxy
    End Function

    ''' <summary>
    ''' The Authorization (for 401) or Proxy-Authorization (for 407) header that answers the
    ''' response's digest challenge (RFC 2617, MD5, with qop=auth when the challenge offers it).
    ''' </summary>
    Friend Function GetAuthorization(ByVal challenge As SIPResponse, ByVal method As SIPRequest.RequestMethod, ByVal uri As Uri) As SIPHeader
        Dim proxy As Boolean = challenge.StatusCode = SIPResponse.ResponseStatusCodes.ProxyAuthenticationRequired
        Dim header As SIPHeader = challenge.GetHeader(If(proxy, "Proxy-Authenticate", "WWW-Authenticate"))
        Dim parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(header.Value, "(\w+)=(""[^""]*""|[^,\s]+)")
            parameters(m.Groups(1).Value) = m.Groups(2).Value.Trim(""""c)
        Next
        Dim user As String = If(String.IsNullOrEmpty(AuthId), UserName, AuthId)
        Dim realm As String = parameters("realm")
        Dim nonce As String = parameters("nonce")
        Dim digestUri As String = uri.OriginalString
        Dim ha1 As String = MD5Hex(String.Format("{0}:{1}:{2}", user, realm, Password))
        Dim ha2 As String = MD5Hex(String.Format("{0}:{1}", SIPRequest.MethodName(method), digestUri))
        Dim value As String = String.Format("Digest username=""{0}"", realm=""{1}"", nonce=""{2}"", uri=""{3}"", algorithm=MD5", user, realm, nonce, digestUri)
        If parameters.ContainsKey("qop") AndAlso parameters("qop").Split(","c).Contains("auth") Then
            Dim cnonce As String = SIPRequest.NewId()
            value &= String.Format(", response=""{0}"", qop=auth, nc=00000001, cnonce=""{1}""", MD5Hex(String.Format("{0}:{1}:00000001:{2}:auth:{3}", ha1, nonce, cnonce, ha2)), cnonce)
        Else
            value &= String.Format(", response=""{0}""", MD5Hex(String.Format("{0}:{1}:{2}", ha1, nonce, ha2)))
        End If
        If parameters.ContainsKey("opaque") Then value &= String.Format(", opaque=""{0}""", parameters("opaque"))
        Return New SIPStandardHeader(If(proxy, "Proxy-Authorization", "Authorization"), value)
    End Function

    Private Shared Function MD5Hex(ByVal text As String) As String
        Using md5Hash As MD5 = MD5.Create()
            Return String.Concat(md5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
End Class
