' Sends complete RTP frames through an RTPSession supplied by the caller and logs the first
' packet's header fields on each send. The destination endpoint is kept only to identify the
' instance in log lines through ToString.
Option Strict On
Option Explicit On
Option Infer Off

Imports StreamCoders.Network

Imports VelroTo.Common

Public Class RTPOut
    Implements IDisposable

    Private _Participant As StreamCoders.Network.RTPParticipant
    ''' <summary>
    ''' The session created here is replaced by the one passed to the constructor.
    ''' </summary>
    Private _Session As New RTPSession

    Private _Destination As Net.IPEndPoint

    Public Sub New(ByVal destination As Net.IPEndPoint, ByVal session As RTPSession)
        _Destination = destination
        _Session = session
    End Sub

    Public Sub Send(frame As RTPFrame)
        ' Null and empty frames are ignored, so Peek below is only called on a frame that holds at
        ' least one packet.
        If frame Is Nothing Then Exit Sub
        If frame.PacketCount <= 0 Then Exit Sub
        Dim pckt As IRTPPacket = frame.Peek
        ' Only the first packet's fields are logged, and SSRC is written as "?".
        AudioControl.LogRtpOut.WriteVerbose("{0} - {1} packets sent (Payload:{2}, Seq:{3}, SSRC:{4}, Timestamp:{5}, Length:{6})", Me.ToString, frame.PacketCount, pckt.PayloadType, pckt.SequenceNumber, "?", pckt.Timestamp, pckt.DataSize)
        _Session.Send(frame)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Private Sub CleanUp()
        Try

        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Sub

#End Region


#Region "IDisposable Support"

    Public Overrides Function ToString() As String
        Return String.Format("RTPOut {0}", _Destination)
    End Function

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
