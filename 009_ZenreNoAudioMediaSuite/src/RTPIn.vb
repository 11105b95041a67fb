' Receives RTP audio for one local endpoint. The constructor takes over the given session's packet
' and SSRC callbacks, so arriving packets of the expected payload type are placed in a jitter
' buffer, and a consumer polls GetNextBuffer for complete frames. GetNextBuffer checks that each
' frame continues the previous frame's sequence numbers and logs any gap. Reset returns the
' counters and the buffer to their starting state. Disposal releases the jitter buffer, and after
' that GetNextBuffer and Reset can no longer be used.
Option Strict On
Option Explicit On
Option Infer Off

Imports StreamCoders.Network

Imports VelroTo.Common

Public Class RTPIn
    Implements IDisposable

    Private _Session As RTPSession
    Private _LocalEp As Net.IPEndPoint
    Private _JitterBuffer As JitterBuffer
    Private _Payload As Integer

    ''' <summary>
    ''' Holds the last sequence number of the last frame returned. A value of 0 means no frame has
    ''' been returned yet, which also suppresses the continuity warning.
    ''' </summary>
    Private _SequenceNumber As UInteger
    Private _TotalLoss As UInteger
    Private _CurrentLoss As UInteger
    Private _LastReceived As DateTime

    Private _LastLossStatus As DateTime

    Public Event RTPPacketReceived()


    Public Sub New(ByVal localEp As System.Net.IPEndPoint, ByVal session As RTPSession, ByVal prefetch As TimeSpan, ByVal jitter As TimeSpan, ByVal timeCodeBasePerSecond As UInteger, ByVal payload As Integer)
        _LocalEp = localEp
        _Payload = payload

        _JitterBuffer = New JitterBuffer(localEp.ToString, prefetch, jitter, timeCodeBasePerSecond, 100)

        _Session = session
        ' Assignment replaces any callback the session already had, so only the last RTPIn built
        ' on a session receives its packets. RTCP packets are not handled.
        _Session.NewRTPPacket = New RTPSession.NewRTPPacket_Callback(AddressOf NewRTPPacket)
        _Session.NewRTCPPacket = Nothing
        _Session.NewSSRC = New RTPSession.NewSSRC_Callback(AddressOf NewSSRC)
    End Sub

    Public Sub Reset()
        SyncLock _JitterBuffer
            _JitterBuffer.Reset()

            _SequenceNumber = 0
            _TotalLoss = 0
            _CurrentLoss = 0
            _LastReceived = Nothing
            _LastLossStatus = Nothing
        End SyncLock
    End Sub

    Public ReadOnly Property JitterBuffer() As JitterBuffer
        Get
            Return _JitterBuffer
        End Get
    End Property

    Private Function NewRTPPacket(ByVal packet As RTPPacket, ByVal rawBuffer() As Byte) As Boolean
        Try
            ' Packets of another payload type are dropped, and type 13 is dropped without a
            ' warning. RTPPacketReceived is still raised for every packet, whether dropped or not.
            ' If an exception occurs it is logged, and the function then returns the default
            ' False, the same value as the normal path.
            If packet.PayloadType <> _Payload Then
                ' Ignore comfort noise
                If packet.PayloadType <> 13 Then
                    AudioControl.LogRtpIn.WriteWarning("{0} - packet received - wrong payload (Payload:{1}, Seq:{2}, SSRC:{3}, Timestamp:{4}, Length:{5})", Me.ToString, packet.PayloadType, packet.SequenceNumber, packet.SSRC, packet.Timestamp, packet.DataSize)
                End If
            Else
                _JitterBuffer.Add(packet)
            End If

            RaiseEvent RTPPacketReceived()

            If packet.SequenceNumber = 1 Then
                AudioControl.LogRtpIn.WriteLine("{0} - first RTP packet received", Me.ToString)
            End If
            Return False
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Function

    Private Sub NewSSRC(ByVal ssrc As UInteger)
        Log.General.WriteLine("{0} - NewSSRC {1}", Me.ToString, ssrc)
    End Sub

    Public Function GetNextBuffer() As RTPFrame
        Dim frame As RTPFrame = _JitterBuffer.GetCompleteFrame

        If frame Is Nothing = False Then
            If frame.LowestSequenceNumber <> _SequenceNumber + 1 Then
                ' A mismatch is not reported before the first frame or after Reset (value 0), or
                ' after 65535, where the next frame starts again at 0 rather than at 65536.
                If _SequenceNumber = 0 = False AndAlso _SequenceNumber = UInt16.MaxValue = False Then
                    AudioControl.Log.WriteWarning("{0} - previous packet sequence number {1}. This packet sequence number {2}", Me.ToString, _SequenceNumber, frame.LowestSequenceNumber)
                End If
            End If
            ' The result is masked to 16 bits so it wraps like the RTP field. For example, lowest
            ' 65534 with 3 packets gives 65536 And &HFFFF = 0, and a following frame starting at 1
            ' then matches 0 + 1.
            _SequenceNumber = CUInt((frame.LowestSequenceNumber + frame.PacketCount - 1) And &HFFFF)
            If _CurrentLoss > 0 Then
                ' Year 1 is the default DateTime, which means no frame has been returned since
                ' creation or Reset.
                If _LastReceived.Year = 1 AndAlso _CurrentLoss < 10 Then
                    AudioControl.Log.WriteVerbose("{0} - temporary loss of RTP data received since {1}. Packets lost: {2}. (Total loss: {3})", Me.ToString, _LastReceived, _CurrentLoss, _TotalLoss)
                Else
                    AudioControl.Log.WriteWarning("{0} - temporary loss of RTP data received since {1}. Packets lost: {2}. (Total loss: {3})", Me.ToString, _LastReceived, _CurrentLoss, _TotalLoss)
                End If
            End If
            _LastReceived = Now
            _CurrentLoss = 0
            Return frame
        Else
            Return Nothing
        End If
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Public Sub CleanUp()
        ' CleanUp is public and is not guarded by disposedValue. A second call finds _JitterBuffer
        ' set to Nothing, and the resulting exception is only logged.
        Try
            _JitterBuffer.Dispose()
            _JitterBuffer = Nothing
        Catch ex As Exception
            If Log.Instance Is Nothing = False Then AudioControl.Log.WriteError(ex.ToString)
        End Try
    End Sub

#End Region

#Region "IDisposable Support"

    Public Overrides Function ToString() As String
        Return String.Format("RTPIn {0}", _LocalEp)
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
