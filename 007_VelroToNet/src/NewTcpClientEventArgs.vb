''' <summary>
''' A client accepted by TcpListener, as the raw socket client.
''' </summary>
Public Class NewTcpClientEventArgs
    Inherits EventArgs

    Public Sub New(ByVal client As System.Net.Sockets.TcpClient)
        Me.Client = client
    End Sub

    Public ReadOnly Property Client As System.Net.Sockets.TcpClient
End Class
