' Sets up the library speech decoder for each codec. G.711 and G.722 run at a fixed 64000 bit/s,
' Opus uses the codec's sample rate and bitrate, and Speex picks the 8 kHz or 16 kHz variant. If
' setup throws, the decoder is disposed, any error from that disposal is ignored, and the original
' exception is rethrown. Decode logs every exception, native SEH faults included, and returns
' Nothing, so callers must expect a missing result. CleanUp also logs its errors instead of
' throwing, but only when a log instance exists.
Imports StreamCoders.Decoder
Imports VelroTo.Common

''' <summary>
''' Decodes the G.711, G.722, Speex and Opus payloads through the library's speech decoder.
''' </summary>
Public Class SpeechDecoder
	Inherits Decoder

	Private _Decoder As StreamCoders.Decoder.SpeechDecoder

	Public Sub New(ByVal codec As CodecDefinition)
		_Decoder = New StreamCoders.Decoder.SpeechDecoder
		Try
			' Any other codec value skips SetCodec and goes straight to Init.
			Select Case codec.Codec
				Case CodecDefinition.Codecs.G711aLaw
					_Decoder.SetCodec(StreamCoders.SpeechCodecs.G711Alaw)
					_Decoder.Bitrate = 64000
				Case CodecDefinition.Codecs.G711uLaw
					_Decoder.SetCodec(StreamCoders.SpeechCodecs.G711Mulaw)
					_Decoder.Bitrate = 64000
				Case CodecDefinition.Codecs.G722
					_Decoder.SetCodec(StreamCoders.SpeechCodecs.G722)
					_Decoder.Bitrate = 64000
				Case CodecDefinition.Codecs.Opus
					' Decoded at the rate the encoder of the same call takes its input.
					_Decoder.SetCodec(StreamCoders.SpeechCodecs.Opus)
					_Decoder.SampleRate = CInt(codec.SampleRate)
					_Decoder.Bitrate = codec.BitRate

				Case CodecDefinition.Codecs.SPEEX
					' For example, 8000 selects Speex8, 16000 selects Speex16, and 32000 throws.
					' The Catch below then disposes the decoder and rethrows.
					If codec.SampleRate = 8000 Then
						_Decoder.SetCodec(StreamCoders.SpeechCodecs.Speex8)
					ElseIf codec.SampleRate = 16000 Then
						_Decoder.SetCodec(StreamCoders.SpeechCodecs.Speex16)
					Else
						Throw New NotSupportedException(String.Format("SPEEX sample rate {0} not supported", codec.SampleRate))
					End If
					_Decoder.Bitrate = codec.BitRate
			End Select
			If _Decoder.Init() = False Then Throw New ApplicationException("Failed to initalise decoder")
		Catch ex As Exception
			Try
				_Decoder.Dispose()
				_Decoder = Nothing
			Catch ex2 As Exception
			End Try
			' A bare Throw keeps the original exception and its stack trace.
			Throw
		End Try
	End Sub

	Public Overrides Function Decode(ByVal buffer() As Byte) As Byte()
		Try
			Return _Decoder.Decode(buffer)
		Catch ex As System.Runtime.InteropServices.SEHException
			AudioControl.Log.WriteError("{0} (error code {1})", ex.ToString, ex.ErrorCode)
			Return Nothing
		Catch ex As Exception
			AudioControl.Log.WriteError("{0}", ex.ToString)
			Return Nothing
		End Try
	End Function

	Public Overrides Sub CleanUp()
		Try

			If _Decoder IsNot Nothing Then
				_Decoder.Dispose()
				_Decoder = Nothing
			End If
		Catch ex As Exception
			If Log.Instance IsNot Nothing Then AudioControl.Log.WriteError(ex.ToString)
		End Try
	End Sub
End Class
