' Describes one audio codec setting for a call: the codec, its RTP payload type, sample rate, bit
' rate and channel count, plus the MPEG layer or AAC profile and configuration where they apply.
' There are three constructors (general, MPEG audio and AAC) and shared factories that fix G.711
' and G.722 at 8000 Hz, 64000 bps, mono. GetCodec turns the fields into a readable label, and
' ToString adds the payload number to it. Direction and ConnectionEndpoint are the only public
' fields that can be set after construction; the AAC configuration can also change, through
' AACConfig.
Imports System.Net

<Serializable()> Public Class CodecDefinition
	Public Enum Codecs
		G711uLaw = 0
		G711aLaw = 8
		G722 = 9
		MPA = 14
		AAC = 15
		SPEEX = 16
		G726 = 17
		G729a = 18
		PCM = 19
           PCMBigEndian = 20
           Opus = 21
	End Enum

	Public Enum AACAudioType
		LC = 0
		HE = 1
		HE2 = 2
		LD = 4
		ELD = 6
	End Enum
	Public Readonly Codec As CodecDefinition.Codecs
	Public ReadOnly Payload As RTPAVPProfile
	Public ReadOnly SampleRate As UInteger
	Public ReadOnly BitRate As Integer
	''' <summary>
	''' Each constructor overwrites this default of 1.
	''' </summary>
	Public ReadOnly Channels As UInteger = 1
	Public ReadOnly MpegLayer As Integer
	Public ReadOnly AACProfile As CodecDefinition.AACAudioType
       Private _AACConfig As String

       Public Sub New(ByVal codec As Codecs, ByVal payload As RTPAVPProfile, ByVal sampleRate As UInteger, ByVal bitRate As Integer, ByVal channels As UInt32)
           Me.Codec = codec
           Me.Payload = payload
           Me.SampleRate = sampleRate
           Me.BitRate = bitRate
           Me.Channels = channels
       End Sub
	''' <summary>
	''' Codec is forced to MPA here, and AACProfile keeps its default of LC.
	''' </summary>
	Public Sub New(ByVal payload As RTPAVPProfile, mpegLayer As Integer, sampleRate As UInteger, bitRate As Integer, channels As UInteger)
		Me.Codec = Codecs.MPA
		Me.Payload = payload
		Me.MpegLayer = mpegLayer
		Me.SampleRate = sampleRate
		Me.BitRate = bitRate
		Me.Channels = channels
	End Sub
	Public Sub New(ByVal payload As RTPAVPProfile, ByVal aacProfile As AACAudioType, sampleRate As UInteger, bitRate As Integer, aacConfig As String, channels As UInteger)
		Me.Codec = Codecs.AAC
		Me.Payload = payload
		Me.AACProfile = aacProfile
		Me.SampleRate = sampleRate
		Me.BitRate = bitRate
		Me.Channels = channels
		' A null or empty configuration leaves _AACConfig as Nothing.
		If String.IsNullOrEmpty(aacConfig) Then
			Return
		End If
		Me._AACConfig = aacConfig
	End Sub

	Shared Function CreateG711aCodec(ByVal payLoad As RTPAVPProfile) As CodecDefinition
		Return New CodecDefinition(Codecs.G711aLaw, payLoad, 8000, 64000, 1)
	End Function

	Shared Function CreateG711uCodec(ByVal payLoad As RTPAVPProfile) As CodecDefinition
		Return New CodecDefinition(Codecs.G711uLaw, payLoad, 8000, 64000, 1)
	End Function

	Shared Function CreateG722Codec(ByVal payLoad As RTPAVPProfile) As CodecDefinition
		Return New CodecDefinition(Codecs.G722, payLoad, 8000, 64000, 1)
	End Function

	''' <summary>
	''' The channel word is built first, then a label chosen by codec. Example: MPA, layer 3, 44100
	''' Hz, 128000 bps, 2 channels gives "MPL3 stereo(44.1k, 128kbps)".
	''' </summary>
	Function GetCodec() As String
		Dim str As String
		Select Case Channels
			Case 1UI
				str = "mono"
				Exit Select
			Case 2UI
				str = "stereo"
				Exit Select
			Case Else
				' Example: 6 channels gives "6 channel".
				str = CStr(Me.Channels) & " channel"
				Exit Select
		End Select
		Select Case Me.Codec
			Case Codecs.MPA
				If Me.MpegLayer = 3 Then
					Return String.Format("{0} {1}({2}k, {3}kbps)", New Object() {"MPL3", str, CDbl(Me.SampleRate) / 1000, CDbl(Me.BitRate) / 1000})
				End If
				' Any layer other than 2 or 3 prints the enum name "MPA" and the layer number.
				If Me.MpegLayer <> 2 Then
					Return String.Format("{0} {1}({2}k, {3}kbps, Layer {4})", New Object() {Me.Codec, str, CDbl(Me.SampleRate) / 1000.0, CDbl(Me.BitRate) / 1000.0, Me.MpegLayer})
				End If
				Return String.Format("{0} {1}({2}k, {3}kbps)", New Object() {"MPL2", str, CDbl(Me.SampleRate) / 1000, CDbl(Me.BitRate) / 1000})
			Case Codecs.AAC
				Return String.Format("{0} {1}({2}k, {3}kbps, Profile:{4})", Me.Codec, str, CDbl(Me.SampleRate) / 1000, CDbl(Me.BitRate) / 1000, Me.AACProfile)
			Case Codecs.G711aLaw
				' The G.711 labels leave out the channel word and the rates.
				Return String.Format("G711 A-law", New Object() {})
				
			Case Codecs.G711uLaw
				Return String.Format("G711 u-law", New Object() {})
				
			Case Codecs.SPEEX
				' A rate other than 8000 or 16000 is shown in kHz. Example: 32000 Hz at 24000 bps,
				' mono, gives "SPEEX 32k (mono, 24kbps)".
				Select Case Me.SampleRate
					Case 8000
						Return String.Format("{0} NB ({1}, {2}kbps)", Me.Codec, str, CDbl(Me.BitRate) / 1000)
					Case 16000
						Return String.Format("{0} WB ({1}, {2}kbps)", Me.Codec, str, CDbl(Me.BitRate) / 1000)
					Case Else
						Return String.Format("{0} {2}k ({1}, {3}kbps)", Me.Codec, str, CDbl(Me.SampleRate) / 1000, CDbl(Me.BitRate) / 1000)
				End Select
		End Select
		' Codecs with no case above, such as G722 or Opus, give just the enum name, for example
		' "G722".
		Return String.Format("{0}", Me.Codec)
	End Function

	Public Overloads Overrides Function ToString() As String
		Dim format As String = "Codec {0} (Payload: {1})"
		Dim ar(1) As Object
		ar(0) = Me.GetCodec()
		' The payload is shown as its number. Example: CreateG711aCodec(PCMA) prints "Codec G711
		' A-law (Payload: 8)".
		ar(1) = CStr(CUInt(Me.Payload))
		Return String.Format(format, ar)
	End Function

	Public Property AACConfig As String
		Get
			Return Me._AACConfig
		End Get
		Set(ByVal value As String)
			Me._AACConfig = value
		End Set
	End Property
       Public Enum SessionDirection
           sendrecv
           sendonly
           recvonly
           inactive
           active
       End Enum
       ''' <summary>
       ''' No constructor sets this, so it starts as sendrecv, value 0.
       ''' </summary>
       Public Direction As SessionDirection
       Public ConnectionEndpoint As IPEndPoint
End Class
