' Wraps a StreamCoders speech encoder to turn 16-bit mono PCM bytes into encoded RTP frames for
' one codec. The constructor maps a CodecDefinition onto the encoder, setting the input rate,
' codec and a 20 ms packet for each supported codec. If any step fails, it disposes the encoder
' before rethrowing. EncodeToFrame logs and swallows errors and returns Nothing, and
' TimeStampClockRate gives the RTP clock that callers should use for timestamps.
Imports StreamCoders.Network

Public Class SpeechEncoder
	Inherits Encoder

	Private _Enc As StreamCoders.Encoder.SpeechEncoder
	Private _Codec As CodecDefinition.Codecs

	Public Sub New(ByVal codec As CodecDefinition)

		_Enc = New StreamCoders.Encoder.SpeechEncoder

		Try


			_Codec = codec.Codec

			_Enc.InputBitsPerSample = 16
			_Enc.InputChannels = 1
			_Enc.PayloadType = codec.Payload
			_Enc.MaximumInputDataLength = 8000 'This was a bug - DTMF in Speech but mysteriously worked in VoIP? Hacked with speech max size prior to this change fixed a buffer overrun.
			' Taken from the codec first; the G.711 and G.722 cases below override it with their
			' fixed rates.
			_Enc.InputSampleRate = codec.SampleRate
			_Enc.OutputBitrate = codec.BitRate

			Select Case codec.Codec
				Case CodecDefinition.Codecs.G711uLaw 'PCMU / G711 / ulaw
					_Enc.InputSampleRate = 8000
					_Enc.SetCodec(StreamCoders.SpeechCodecs.G711Mulaw)
					_Enc.PacketDuration = 20

				Case CodecDefinition.Codecs.G711aLaw
					_Enc.InputSampleRate = 8000
					_Enc.SetCodec(StreamCoders.SpeechCodecs.G711Alaw)
					_Enc.PacketDuration = 20

				Case CodecDefinition.Codecs.G722
					_Enc.SetCodec(StreamCoders.SpeechCodecs.G722)
					_Enc.InputSampleRate = 16000
					_Enc.PacketDuration = 20

				Case CodecDefinition.Codecs.SPEEX
					' Speex runs only at 8000 or 16000 Hz; any other rate throws.
					If codec.SampleRate = 8000 Then
						_Enc.SetCodec(StreamCoders.SpeechCodecs.Speex8)
					ElseIf codec.SampleRate = 16000 Then
						_Enc.SetCodec(StreamCoders.SpeechCodecs.Speex16)
					Else
						Throw New NotSupportedException(String.Format("SPEEX sample rate {0} not supported", codec.SampleRate))
					End If

					_Enc.PacketDuration = 20

				Case CodecDefinition.Codecs.Opus
					' Opus takes the codec's own rate (8000 to 48000).
					_Enc.SetCodec(StreamCoders.SpeechCodecs.Opus)
					_Enc.PacketDuration = 20


				Case Else
					Throw New NotSupportedException

			End Select

			' A False result from Init is turned into an exception so that it reaches the cleanup
			' below.
			If _Enc.Init = False Then Throw New ApplicationException("Failed to initalise encoder")

		Catch ex As Exception
			Try
				_Enc.Dispose()
				_Enc = Nothing
			Catch : End Try

			Throw
		End Try

	End Sub

	Public Overrides Function EncodeToFrame(ByVal buffer() As Byte) As RTPFrame
		Try
			' A Nothing buffer yields Nothing without calling the encoder.
			If buffer Is Nothing = False Then
				Return _Enc.EncodeToFrame(buffer)
			End If

			Return Nothing
		Catch ex As System.Runtime.InteropServices.SEHException
			AudioControl.Log.WriteError("{0} (error code {1})", ex.ToString, ex.ErrorCode)
			Return Nothing
		Catch ex As Exception
			AudioControl.Log.WriteError(ex.ToString)
			Return Nothing
		End Try
	End Function

	Public Overrides Sub CleanUp()
		If _Enc Is Nothing = False Then
			_Enc.Dispose()
			_Enc = Nothing
		End If
	End Sub

	Public ReadOnly Property PacketDuration() As Integer
		Get
			Return _Enc.PacketDuration
		End Get
	End Property

	Public Overrides ReadOnly Property BitsPerSample() As Integer
		Get
			Return _Enc.InputBitsPerSample
		End Get
	End Property

	Public Overrides ReadOnly Property SampleRate() As Integer
		Get
			Return _Enc.InputSampleRate
		End Get
	End Property

	Public Overrides ReadOnly Property PacketSize() As TimeSpan
		Get
			Return TimeSpan.FromMilliseconds(_Enc.PacketDuration)
		End Get
	End Property

	Public Overrides ReadOnly Property TimeStampClockRate() As UInteger
		Get
			Select Case _Codec
				Case CodecDefinition.Codecs.G722
					' G.722 samples at 16000 Hz, but by the RTP convention for this codec its
					' timestamps advance at 8000 per second. A 20 ms packet therefore advances
					' them by 160.
					Return 8000
				Case CodecDefinition.Codecs.Opus
					' Opus RTP timestamps always run at 48 kHz, whatever the input rate.
					Return 48000
				Case Else
					Return _Enc.InputSampleRate
			End Select
		End Get
	End Property


End Class
