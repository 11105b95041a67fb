Imports System.Net
Imports System.Net.Sockets

Public NotInheritable Class Helper
    ''' <summary>
    ''' A dotted address is parsed; a host name gives its first IPv4 address from DNS.
    ''' </summary>
    Public Shared Function GetIpAddress(ByVal host As String) As IPAddress
        Dim address As IPAddress = Nothing
        If IPAddress.TryParse(host, address) Then Return address
        Return Dns.GetHostAddresses(host).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
    End Function

    Private Sub New()
        ' only static members
    End Sub
End Class
