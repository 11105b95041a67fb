Imports StreamCoders.Encoder
Imports StreamCoders.Network

''' <summary>
''' Base class for every encoder. Each EncodeToFrame call turns one block of PCM into an RTP
''' frame, or Nothing.
''' </summary>
Public MustInherit Class Encoder
	Implements IDisposable

	Public MustOverride Function EncodeToFrame(ByVal buffer() As Byte) As RTPFrame
	Public MustOverride Sub CleanUp()
	Public MustOverride ReadOnly Property BitsPerSample() As Integer
	Public MustOverride ReadOnly Property SampleRate() As Integer
	''' <summary>
	''' Duration of audio carried per frame.
	''' </summary>
	Public MustOverride ReadOnly Property PacketSize() As TimeSpan
	''' <summary>
	''' Ticks per second used for the RTP timestamps.
	''' </summary>
	Public MustOverride ReadOnly Property TimeStampClockRate() As UInteger

	Private disposedValue As Boolean = False        ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				Me.CleanUp()
			End If
		End If
		' Set after the first call, so a second Dispose skips CleanUp.
		Me.disposedValue = True
	End Sub

#Region " IDisposable Support "
	' Do not change or add Overridable to these methods.
	' Put cleanup code in Dispose(ByVal disposing As Boolean).
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region
	''' <summary>
	''' Maps a codec definition to its encoder. This covers the same codec set as
	''' Decoder.CreateDecoder. Unknown codecs throw NotImplementedException.
	''' </summary>
	Public Shared Function CreateEncoder(ByVal codec As CodecDefinition) As Encoder
		Select Case codec.Codec
			Case CodecDefinition.Codecs.G711aLaw, _
				CodecDefinition.Codecs.G711uLaw, _
				CodecDefinition.Codecs.G722, _
				CodecDefinition.Codecs.SPEEX, _
				CodecDefinition.Codecs.Opus
				Return New SpeechEncoder(codec)
			Case CodecDefinition.Codecs.MPA
				Return New MPAEncoder(codec)
			Case CodecDefinition.Codecs.AAC
				Return New AACEncoder(codec)
			Case CodecDefinition.Codecs.PCM, _
				CodecDefinition.Codecs.PCMBigEndian
				Return New PCMEncoder(codec)
			Case Else
				Throw New NotImplementedException
		End Select
	End Function
End Class
