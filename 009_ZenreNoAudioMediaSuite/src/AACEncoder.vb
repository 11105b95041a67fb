' Encodes 16-bit PCM to ADTS-format AAC and wraps each encoded result in an RTP frame through the
' library frame creator, not through FrameEncoder. The constructor maps LC and HE to the low
' profile with SBR off or on and computes the packet duration. It then initialises the encoder and
' seeds the frame creator with a random SSRC, the sample rate as its clock and the payload type. A
' failure at any step calls CleanUp before throwing.
Imports StreamCoders.Encoder
Imports StreamCoders.Network
Imports StreamCoders


Public Class AACEncoder
	Inherits Encoder

	Private _Enc As StreamCoders.Encoder.AACEncoder
	Private _FrameCreator As New StreamCoders.Network.AACFrameCreator
	Private _PacketSize As TimeSpan

	Public Sub New(ByVal codec As CodecDefinition)
		_Enc = New StreamCoders.Encoder.AACEncoder

		_Enc.InputBitsPerSample = 16
		_Enc.InputChannels = CInt(codec.Channels)
		_Enc.InputSampleFrequency = CInt(codec.SampleRate)
		_Enc.MaxPacketSize = 1400
		_Enc.OutputBitrate = codec.BitRate
		_Enc.OutputFormat = StreamCoders.Encoder.AACFormats.ADTS
		Select Case codec.AACProfile
			Case CodecDefinition.AACAudioType.LC
				_Enc.Profile = StreamCoders.Encoder.AACProfiles.LOW
				_Enc.SBR = False
			Case CodecDefinition.AACAudioType.HE
				_Enc.Profile = StreamCoders.Encoder.AACProfiles.LOW
				_Enc.SBR = True
			Case Else
				CleanUp()
				Throw New NotSupportedException(String.Format("AAC Profile '{0}' is not supported", codec.AACProfile.ToString))
		End Select
		' One AAC frame holds 1024 samples, so at 48000 Hz a packet lasts 1024 / 48000 ≈ 21.3 ms.
		_PacketSize = TimeSpan.FromSeconds(1024 / _Enc.InputSampleFrequency)
		If _Enc.Init = False Then
			CleanUp()
			Throw New ApplicationException("Failed to initalise encoder")
		End If
		Dim random As New Random()
		' Next(0, 65535) returns 0 to 65534, so the CUShort conversion cannot overflow.
		_FrameCreator.SSRC = CUShort(random.Next(0, 65535))
		_FrameCreator.ClockResolution = codec.SampleRate
		_FrameCreator.PayloadType = CType(codec.Payload, UInteger)
	End Sub

	Public Overrides ReadOnly Property BitsPerSample() As Integer
		Get
			Return _Enc.InputBitsPerSample
		End Get
	End Property

	Public Overrides Sub CleanUp()
		If _Enc IsNot Nothing Then
			_Enc.Dispose()
			_Enc = Nothing
		End If
	End Sub

	Public Overrides ReadOnly Property SampleRate() As Integer
		Get
			Return _Enc.InputSampleFrequency
		End Get
	End Property

	Public Overrides Function EncodeToFrame(ByVal buffer() As Byte) As StreamCoders.Network.RTPFrame
		If buffer IsNot Nothing Then
			' Returns Nothing for a null buffer, or when the encoder gives back no data for this
			' call.
			Dim data = _Enc.Encode(buffer, True)
			If data IsNot Nothing Then
				Return Me._FrameCreator.CreateAUFrame(data)
			End If
		End If
		Return Nothing
	End Function

	Public Overrides ReadOnly Property PacketSize() As System.TimeSpan
		Get
			Return _PacketSize
		End Get
	End Property

	Public Overrides ReadOnly Property TimeStampClockRate() As UInteger
		Get
			' Fixed at 90 kHz whatever the codec's sample rate is.
			Return 90000
		End Get
	End Property
End Class
