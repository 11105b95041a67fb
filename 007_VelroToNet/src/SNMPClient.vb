Imports VelroTo.Common
Imports System.Net
Imports System.Net.Sockets

Public Class SNMPClient
    Implements IDisposable

    Public Event Received As EventHandler(Of SNMPPacketEventArgs)

    ''' <summary>
    ''' Incoming datagrams arrive through this field's DataReceived event, which UdpReceived
    ''' handles.
    ''' </summary>
    Private WithEvents _Udp As New UdpClient(0)

    ''' <summary>
    ''' The packet is serialized with ToBytes. Close sets _Udp to Nothing, so Send has to be called
    ''' before Close.
    ''' </summary>
    Public Sub Send(packet As SNMPPacket, dest As IPEndPoint)
        _Udp.SendPacket(packet.ToBytes, dest)
    End Sub

    ''' <summary>
    ''' Each datagram is parsed into an SNMPPacket, its first variable binding is logged, and then
    ''' Received is raised. Any failure is logged and the event is not raised. This includes a parse
    ''' error and a PDU whose Vars is empty, because Vars(0) is read for the log line.
    ''' </summary>
    Private Sub UdpReceived(sender As Object, e As DataReceivedEventArgs) Handles _Udp.DataReceived
        Try
            Dim packet = New SNMPPacket(e.Data)
            Dim pdu = packet.Pdu

            ' Only the log level and text depend on ErrorStatus. Received is raised either way.
            If pdu.ErrorStatus = Net.Pdu.PduErrorStatus.noError Then
                Log.General.WriteVerbose(String.Format(ToString & " - {0}-{1} - Id:{2} - {3}={4}", packet.Community, packet.Pdu.Type, packet.Pdu.Id, SNMPPacket.FromUid(packet.Pdu.Vars(0).Name), packet.Pdu.Vars(0).Value))
            Else
                Log.General.WriteError(String.Format(ToString & " - {0}-{1} - Id:{2} - {3}={4} - Error - {5}({6})", packet.Community, packet.Pdu.Type, packet.Pdu.Id, SNMPPacket.FromUid(packet.Pdu.Vars(0).Name), packet.Pdu.Vars(0).Value, packet.Pdu.ErrorStatus, packet.Pdu.ErrorIndex))

            End If
            RaiseEvent Received(Me, New SNMPPacketEventArgs(packet))
        Catch ex As Exception
            Log.General.WriteError("{0} - {1}", ToString, ex.ToString)
        End Try

    End Sub

    Public Overrides Function ToString() As String
        Return "SNMP Client"
    End Function


#Region "IDisposable Support"
    ''' <summary>
    ''' Setting _Udp to Nothing makes repeated calls do nothing. Because the field is WithEvents,
    ''' this also detaches UdpReceived.
    ''' </summary>
    Sub Close()
        If _Udp IsNot Nothing Then
            _Udp.Dispose()
            _Udp = Nothing
        End If
    End Sub
    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' The flag is set even when disposing is False, so any later Dispose call skips Close.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then Close()
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
