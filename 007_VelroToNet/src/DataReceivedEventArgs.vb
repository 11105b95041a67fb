''' <summary>
''' The bytes of one read or datagram, sized to the data.
''' </summary>
Public Class DataReceivedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal data As Byte())
        Me.Data = data
    End Sub

    Public ReadOnly Property Data As Byte()
End Class
