''' <summary>
''' Base class for every decoder. Decode turns one received payload into PCM bytes, and CleanUp
''' releases the codec resources.
''' </summary>
Public MustInherit Class Decoder
	Implements IDisposable

	Public MustOverride Function Decode(ByVal buffer() As Byte) As Byte()

	Public MustOverride Sub CleanUp()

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
	''' Maps a codec definition to its decoder. This covers the same codec set as
	''' Encoder.CreateEncoder, so a new codec needs a case in both. Unknown codecs throw
	''' NotImplementedException.
	''' </summary>
	Public Shared Function CreateDecoder(ByVal codec As CodecDefinition) As Decoder
		Select Case codec.Codec
			Case CodecDefinition.Codecs.G711aLaw, _
			 CodecDefinition.Codecs.G711uLaw, _
			 CodecDefinition.Codecs.G722, _
			 CodecDefinition.Codecs.SPEEX, _
			 CodecDefinition.Codecs.Opus
				Return New SpeechDecoder(codec)
			Case CodecDefinition.Codecs.MPA
				Return New MPADecoder(codec)
			Case CodecDefinition.Codecs.AAC
				Return New AACDecoder(codec)
			Case CodecDefinition.Codecs.PCM, _
				CodecDefinition.Codecs.PCMBigEndian
				Return New PCMDecoder(codec)
			Case Else
				Throw New NotImplementedException
		End Select
	End Function
End Class
