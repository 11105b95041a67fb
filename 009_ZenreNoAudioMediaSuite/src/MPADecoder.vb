' Decodes MPEG audio with the library MP3 decoder after stripping a small header. Each buffer
' starts with two 16-bit fields, and the second one gives a count of extra bytes to skip. The
' remaining bytes go to the decoder. If construction fails, the library decoder is disposed before
' the exception is rethrown.
Imports StreamCoders.Decoder
Imports StreamCoders.Encoder

Public Class MPADecoder
	Inherits Decoder

	Private _Decoder As StreamCoders.Decoder.MP3Decoder

	Public Sub New(ByVal codec As CodecDefinition)
		_Decoder = New StreamCoders.Decoder.MP3Decoder
		Try
			_Decoder.BitsPerSample = 16
			_Decoder.Channels = CInt(codec.Channels)
			_Decoder.SampleRate = CInt(codec.SampleRate)
			If _Decoder.Init() = False Then Throw New ApplicationException("Failed to initalise decoder")
		Catch
			_Decoder.Dispose()
			_Decoder = Nothing
			Throw
		End Try

	End Sub

	Public Overrides Sub CleanUp()
		If _Decoder IsNot Nothing Then
			_Decoder.Dispose()
			_Decoder = Nothing
		End If

	End Sub

	Public Overrides Function Decode(ByVal buffer() As Byte) As Byte()
		Using ms As New System.IO.MemoryStream(buffer)
			Using r As New System.IO.BinaryReader(ms)
				Dim seq = r.ReadUInt16
				' BinaryReader is little-endian: for 00 00 02 00 AA BB followed by audio, paylen
				' is 2 and AA BB are skipped. MPAEncoder writes both fields as zero, so nothing is
				' skipped for its output.
				Dim paylen = r.ReadUInt16
				r.ReadBytes(CInt(paylen))
				Dim data = r.ReadBytes(CInt(ms.Length - ms.Position))
				Dim ret = _Decoder.Decode(data)
				Return ret
			End Using
		End Using
	End Function

End Class
