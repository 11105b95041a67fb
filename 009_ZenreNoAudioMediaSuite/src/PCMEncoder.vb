' Passes 16-bit PCM through unchanged, or with each byte pair swapped for the big-endian variant,
' and lets FrameEncoder turn each buffer into an RTP packet. The RTP clock rate equals the codec's
' sample rate, and packets last 20 ms at any rate. No library resources are held, so CleanUp has
' nothing to release.
Imports StreamCoders
Imports StreamCoders.Network
Imports StreamCoders.Encoder
Imports StreamCoders.Decoder

Public Class PCMEncoder
	Inherits FrameEncoder


	Private _PacketSize As TimeSpan
	Private _SampleRate As UInteger
	Private _BitsPerSample As Integer
	Private _BigEndian As Boolean
	Public Sub New(ByVal codec As CodecDefinition)
		MyBase.New(CInt(codec.Payload))
		Select Case codec.Codec
			Case CodecDefinition.Codecs.PCM
				Me._PacketSize = TimeSpan.FromMilliseconds(20)
				Me._SampleRate = codec.SampleRate
				Me._BitsPerSample = 16
			Case CodecDefinition.Codecs.PCMBigEndian
				Me._PacketSize = TimeSpan.FromMilliseconds(20)
				Me._SampleRate = codec.SampleRate
				Me._BitsPerSample = 16
				Me._BigEndian = True

		Case Else
				Throw New NotSupportedException
		End Select
	End Sub

	Public Overrides ReadOnly Property BitsPerSample() As Integer
		Get
			Return _BitsPerSample
		End Get
	End Property

	Public Overrides Sub CleanUp()
		
	End Sub

	Public Overrides ReadOnly Property PacketSize() As System.TimeSpan
		Get
			Return _PacketSize
		End Get
	End Property

	Public Overrides ReadOnly Property SampleRate() As Integer
		Get
			Return CInt(_SampleRate)
		End Get
	End Property

	Protected Overrides Function Encode(ByVal buffer() As Byte) As EncodedData
		Dim ret As New EncodedData
		If Me._BigEndian = True Then
			'swap byte order
			Dim data(buffer.Length - 1) As Byte
			' Expects an even length, because each step reads buffer(a + 1) and an odd length
			' throws on the last pair.
			For a As Integer = 0 To buffer.Length - 1 Step 2
				data(a + 1) = buffer(a)
				data(a) = buffer(a + 1)
			Next
			ret.Data = data
		Else
			ret.Data = buffer
		End If

		' Advances the timestamp by the byte count divided by 2. For example, 640 bytes give 320,
		' which equals the sample count only for a single channel.
		ret.PacketTime = CInt(buffer.Length / 2)
		Return ret
	End Function

	Public Overrides ReadOnly Property TimeStampClockRate() As UInteger
		Get
			Return _SampleRate
		End Get
	End Property
End Class
