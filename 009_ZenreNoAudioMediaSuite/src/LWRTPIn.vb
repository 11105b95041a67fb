' Feeds RTP packets for one destination address into a JitterBuffer with a 48 kHz timestamp clock
' and room for 5000 frames, and pulls frames back out for playback. RTPReceived keeps only payload
' types 96 and 97. GetNextBuffer takes the next frame and tracks sequence numbers across frames so
' it can log gaps.
Imports StreamCoders.Network

Friend Class LWRTPIn
	Implements IDisposable

	Private _JitterBuffer As JitterBuffer
	Private _DestIp As System.Net.IPAddress
	Private _JitterPrefetch As TimeSpan
       Private _RtpClockStart As Date
       Private _TotalLoss As UInteger
	Private _CurrentLoss As UInteger
	''' <summary>
	''' Last sequence number of the previous frame, kept within 16 bits. A value of 0 means none has
	''' been stored yet.
	''' </summary>
	Private _SequenceNumber As UInteger
	Private _LastReceived As Date

	Public Sub New(ByVal destEp As System.Net.IPAddress, ByVal jitterPrefetch As TimeSpan, ByVal maxJitter As TimeSpan)
		_DestIp = destEp
		_JitterPrefetch = jitterPrefetch
           _JitterBuffer = New JitterBuffer("LW " & destEp.ToString, jitterPrefetch, maxJitter, 48000, 5000)
	End Sub

	Public Sub Reset()
           SyncLock _JitterBuffer
               _JitterBuffer.Reset()
               _SequenceNumber = Nothing
               _TotalLoss = Nothing
               _CurrentLoss = Nothing
               _LastReceived = Nothing
           End SyncLock
	End Sub

	Public ReadOnly Property JitterBuffer() As JitterBuffer
		Get
			Return _JitterBuffer
		End Get
	End Property

	Public Sub RTPReceived(ByVal source As System.Net.IPEndPoint, ByVal destination As System.Net.IPEndPoint, ByVal packet As RTPPacket)
		Select Case packet.PayloadType
			Case 96, 97
				_JitterBuffer.Add(packet)
			Case Else
				Exit Sub
		End Select

	End Sub

	Public Function GetNextBuffer() As RTPFrame
		Dim RtpFrame As RTPFrame = _JitterBuffer.GetCompleteFrame

		If RtpFrame Is Nothing = False Then
			' The check is skipped when nothing is stored yet (0). It is also skipped at 65535,
			' where the next number wraps to 0 but the stored value plus one would be 65536.
			If RtpFrame.LowestSequenceNumber <> _SequenceNumber + 1 AndAlso _SequenceNumber <> Nothing AndAlso _SequenceNumber <> UInt16.MaxValue Then AudioControl.Log.WriteWarning("{0} - previous packet sequence number {1}. This packet sequence number {2}", ToString, _SequenceNumber, RtpFrame.LowestSequenceNumber)
			' Stores the frame's last sequence number: a lowest number of 65534 with 3 packets
			' gives 65536, which masks to 0.
			_SequenceNumber = CUInt((RtpFrame.LowestSequenceNumber + RtpFrame.PacketCount - 1) And &HFFFF)

			If _CurrentLoss > 0 Then

				' Year 1 is the default date, meaning nothing has been received yet, so small
				' losses are logged only as verbose.
				If _LastReceived.Year = 1 AndAlso _CurrentLoss < 10 Then
					AudioControl.Log.WriteVerbose("{0} - temporary loss of RTP data received since {1}. Packets lost: {2}. (Total loss: {3})", ToString, _LastReceived, _CurrentLoss, _TotalLoss)
				Else
					AudioControl.Log.WriteWarning("{0} - temporary loss of RTP data received since {1}. Packets lost: {2}. (Total loss: {3})", ToString, _LastReceived, _CurrentLoss, _TotalLoss)
				End If

			End If

			_LastReceived = Now
			_CurrentLoss = 0

			Return RtpFrame
		Else
			Return Nothing
		End If
	End Function

	Public Sub CleanUp()
		' Errors from disposing are logged, when a log exists, instead of being thrown.
		Try
			_JitterBuffer.Dispose()
			_JitterBuffer = Nothing
		Catch ex As Exception
               If VelroTo.Common.Log.Instance Is Nothing = False Then AudioControl.Log.WriteError(ex.ToString)
           End Try

	End Sub

	Public Overrides Function ToString() As String
		Return String.Format("LWRTPIn {0}", _DestIp)
	End Function

#Region "IDisposable Support"
	Private disposedValue As Boolean = False        ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				CleanUp()
			End If

		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
