' Base for encoders that send each encoded chunk as one RTP packet. Subclasses implement Encode,
' and the sealed EncodeToFrame wraps its result in a version-2 packet with the payload type and a
' random SSRC. It also sets a sequence number that advances on every packet and a timestamp that
' grows by each chunk's PacketTime. Sequence and timestamp state live in this base, so all packets
' from one instance form a single stream.
Imports StreamCoders.Network

Public MustInherit Class FrameEncoder
	Inherits Encoder

	Private _PayloadType As Integer
	Private _Sequence As New StreamCoders.Network.ExtendedSequenceNumber
	Private _SequenceNumber As UInteger
	Private _SSRC As UInteger
	Private _TimeStamp As UInteger

	Public Sub New(ByVal payLoadType As Integer)
		_PayloadType = payLoadType
		Dim random As New Random()
		' Random start, and Next(0, 65535) always fits in 16 bits.
		_SequenceNumber = CUShort(random.Next(0, 65535))
		_SSRC = CUInt(random.Next())
	End Sub

	Protected MustOverride Function Encode(ByVal buffer() As Byte) As EncodedData
	Public NotOverridable Overrides Function EncodeToFrame(ByVal buffer() As Byte) As RTPFrame
		Dim value = Encode(buffer)
		If value IsNot Nothing Then
			Dim f As New RTPFrame

			Dim p As New RTPPacket
			p.DataPointer = value.Data
			p.PayloadType = _PayloadType
			_SequenceNumber = _Sequence.GetNextSequenceNumber(CUShort(_SequenceNumber))
			p.SequenceNumber = _SequenceNumber
			p.SSRC = _SSRC
			'RTP timestamps wrap around at 32 bits
			_TimeStamp = CUInt((CLng(_TimeStamp) + value.PacketTime) And &HFFFFFFFFL)
			p.Timestamp = _TimeStamp
			p.Version = 2
			p.Marker = False
			f.AddPacket(p)

			Return f
		End If

		Return Nothing
	End Function


	Protected Class EncodedData
		Public [Data]() As Byte
		Public PacketTime As Integer
	End Class
End Class
