' Encodes 16-bit PCM to constant-bitrate MPEG audio with the library MP3 encoder and hands each
' encoded frame to FrameEncoder for RTP packaging. The constructor copies channels, sample rate,
' layer and bitrate from the codec definition and derives the packet duration from the layer. On
' an unknown layer or a failed Init it disposes the encoder before throwing. Encode puts two
' 16-bit fields in front of each frame, and MPADecoder reads and strips that same layout.
Imports StreamCoders.Encoder
Imports System.IO

Public Class MPAEncoder
	Inherits FrameEncoder



	Private _Enc As StreamCoders.Encoder.MP3Encoder
	Private _PacketSize As TimeSpan

	Public Sub New(ByVal codec As CodecDefinition)

		MyBase.New(CInt(codec.Payload))
		_Enc = New StreamCoders.Encoder.MP3Encoder
		_Enc.AdvancedNoiseShaping = False
		_Enc.BitrateMode = StreamCoders.Encoder.BitrateModes.CBR
		_Enc.InputBitsPerSample = 16
		_Enc.InputChannels = CInt(codec.Channels)
		_Enc.InputSampleFrequency = CInt(codec.SampleRate)
		_Enc.Layer = codec.MpegLayer
		_Enc.LowPassFilter = True
		_Enc.MPEG1Upsample = False
		_Enc.OutputBitrate = codec.BitRate
		' Channel counts other than 1 or 2 leave StereoMode at the library default.
		Select Case codec.Channels
			Case 1
				_Enc.StereoMode = StereoModes.Mono
			Case 2
				_Enc.StereoMode = StereoModes.JointStereo
		End Select

		Select Case _Enc.Layer
			Case 1
				_PacketSize = TimeSpan.FromSeconds(384 / _Enc.InputSampleFrequency)
			Case 2
				_PacketSize = TimeSpan.FromSeconds(1152 / _Enc.InputSampleFrequency)
			Case 3
				_PacketSize = TimeSpan.FromSeconds(1152 / _Enc.InputSampleFrequency)
			Case Else
				CleanUp()
				Throw New NotSupportedException
		End Select
		If _Enc.Init = False Then
			CleanUp()
			Throw New ApplicationException("Failed to initalise encoder")
		End If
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

	Protected Overrides Function Encode(ByVal buffer() As Byte) As FrameEncoder.EncodedData
		If buffer IsNot Nothing Then
			Dim data = _Enc.Encode(buffer, True)
			If data IsNot Nothing Then
				'encoded frame
				Using ms As New MemoryStream
					Using w As New BinaryWriter(ms)
						Dim len As UInt16
						' Both header fields keep their default value of zero.
						Dim seq As UInt16
						'create payload
						w.Write(seq)
						w.Write(len)
						w.Write(data.Buffer)

						Dim f As New EncodedData
						f.Data = ms.ToArray
						' Scaled by 90000 to match TimeStampClockRate, and FrameEncoder adds the
						' result to its running timestamp. For example, 0.026 × 90000 = 2340.
						f.PacketTime = CInt(data.endTime * 90000)
						Return f
					End Using
				End Using
			End If
			Return Nothing
		Else
			Return Nothing
		End If
	End Function

	Public Overrides ReadOnly Property SampleRate() As Integer
		Get
			Return _Enc.InputSampleFrequency
		End Get
	End Property

	Public Overrides ReadOnly Property PacketSize() As System.TimeSpan
		Get
			Return _PacketSize
		End Get
	End Property

	Public Overrides ReadOnly Property TimeStampClockRate() As UInteger
		Get
			Return 90000
		End Get
	End Property
End Class
