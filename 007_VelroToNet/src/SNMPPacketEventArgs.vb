''' <summary>
''' Carries one parsed SNMPPacket to handlers of SNMPClient.Received.
''' </summary>
Public Class SNMPPacketEventArgs
    Inherits EventArgs
    ReadOnly Property Packet As SNMPPacket
    Sub New(packet As SNMPPacket)
        Me.Packet = packet
    End Sub
End Class
