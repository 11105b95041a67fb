' Wraps the library AAC decoder as a Decoder. The constructor fixes 16-bit output and copies
' channels and sample rate from the codec definition. It switches the SBR and PS tools on or off
' by profile and initialises with the codec's AAC config. Decode then hands each raw buffer
' straight to the library. An unsupported profile or a failed Init disposes the library object
' before throwing, so no half-built decoder stays alive. CleanUp disposes once and nulls the
' field, so later calls do nothing.
Imports StreamCoders.Decoder

Public Class AACDecoder
	Inherits Decoder

	Private _Decoder As StreamCoders.Decoder.AACDecoder

	Public Sub New(ByVal codec As CodecDefinition)
		_Decoder = New StreamCoders.Decoder.AACDecoder
		_Decoder.BitsPerSample = 16
		_Decoder.Channels = CInt(codec.Channels)
		_Decoder.SampleRate = CInt(codec.SampleRate)
		_Decoder.AudioSource = StreamSources.RAW_PACKETS
		' LC turns off both tools, HE turns on SBR only, and HE2 turns on SBR and PS.
		Select Case codec.AACProfile
			Case CodecDefinition.AACAudioType.LC
				Me._Decoder.Tools.SBR.Enabled = False
				Me._Decoder.Tools.PS.Enabled = False

			Case CodecDefinition.AACAudioType.HE
				Me._Decoder.Tools.SBR.Enabled = True
				Me._Decoder.Tools.SBR.Priority = 1
				Me._Decoder.Tools.PS.Enabled = False

			Case CodecDefinition.AACAudioType.HE2
				Me._Decoder.Tools.SBR.Enabled = True
				Me._Decoder.Tools.SBR.Priority = 1
				Me._Decoder.Tools.PS.Enabled = True


			Case Else
				_Decoder.Dispose()
				_Decoder = Nothing
				Throw New NotSupportedException(String.Format("AAC Profile '{0}' is not supported", codec.AACProfile.ToString))
		End Select
		If _Decoder.Init(codec.AACConfig) = False Then
			_Decoder.Dispose()
			_Decoder = Nothing
			Throw New ApplicationException("Failed to initalise decoder")
		End If
		AudioControl.Log.WriteLine(
			"AAC Decoder initalised - Config:{0}, Bits:{1}, Channels{2}, Sample rate:{3}, Spectral Band Replication:{4}, Parametric-Sound:{5}",
			codec.AACConfig,
				_Decoder.BitsPerSample,
					_Decoder.Channels,
						_Decoder.SampleRate,
							Me._Decoder.Tools.SBR,
								Me._Decoder.Tools.PS)

	End Sub

	Public Overrides Sub CleanUp()
		If _Decoder IsNot Nothing Then
			_Decoder.Dispose()
			_Decoder = Nothing
		End If
	End Sub

	Public Overrides Function Decode(ByVal buffer() As Byte) As Byte()
		' CleanUp and Dispose null the field, so Decode must not be called after them.
		Dim ret = _Decoder.DecodeAU(buffer)
		Return ret
	End Function
End Class
