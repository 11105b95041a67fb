Imports StreamCoders
Imports StreamCoders.Network
Imports StreamCoders.Encoder
Imports StreamCoders.Decoder

''' <summary>
''' Passes 16-bit PCM through unchanged, or byte-swaps it for the big-endian variant.
''' </summary>
Public Class PCMDecoder
	Inherits Decoder

	Private _BigEndian As Boolean
	
	Public Sub New(ByVal codec As CodecDefinition)
		Select Case codec.Codec
			Case CodecDefinition.Codecs.PCM
			Case CodecDefinition.Codecs.PCMBigEndian
				_BigEndian = True
			Case Else
				Throw New NotSupportedException
		End Select
	End Sub


	Public Overrides Sub CleanUp()

	End Sub

	Public Overrides Function Decode(ByVal buffer() As Byte) As Byte()
		If _BigEndian = True Then
			'swap byte order
			Dim ret(buffer.Length - 1) As Byte
			' Swaps each byte pair. A stray last byte of an odd length is left as zero.
			For a As Integer = 0 To buffer.Length - 2 Step 2
				ret(a + 1) = buffer(a)
				ret(a) = buffer(a + 1)
			Next
			Return ret
		Else
			' Returns the caller's own array, not a copy.
			Return buffer
		End If
	End Function

End Class
