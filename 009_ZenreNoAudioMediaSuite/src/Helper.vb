' Translates between SDP text and the audio codec and endpoint settings a call uses, and lists and
' checks the audio capture and playback devices on the machine. Incoming SDP goes through
' GetSDPMessage. The audio media section is then read for its connection address, direction and
' payload formats, GetCustomFormat turns rtpmap and fmtp attributes into CodecDefinition objects,
' and GetBestFitCodecDefinition picks one of them by a fixed priority. Outgoing SDP runs the other
' way: GetSDPBody fills a fresh message with the local endpoint and writes each codec in the names
' GetCustomFormat reads back. The device methods put ASIO channels first and wave devices second
' into one dictionary, so names colliding across both get numbered suffixes.
Imports ZenreNo.Audio
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports StreamCoders.SDP
Imports VelroTo.Common

''' <summary>
''' Every member is Shared and nothing is held between calls, so callers use the class without
''' keeping an instance.
''' </summary>
Public NotInheritable Class Helper
	Public Sub New()
	End Sub

#Region "Sip Helpers"

	''' <summary>
	''' Parses raw SDP text into the message object that every public SDP reader here starts from.
	''' CR and LF characters are stripped from both ends first. An empty or null body, or one the
	''' parser rejects, raises ApplicationException rather than returning Nothing, so callers never
	''' receive a null message.
	''' </summary>
	Private Shared Function GetSDPMessage(ByVal sdp As String) As SDPMessage
		If String.IsNullOrEmpty(sdp) Then
			Throw New ApplicationException("No SDP body")
		End If
		sdp = sdp.Trim(ControlChars.CrLf.ToCharArray())
		Dim msg As New SDPMessage()
		If Not msg.Parse(sdp) Then
			Throw New ApplicationException("Unable to parse SDP")
		End If
		Return msg
	End Function

	''' <summary>
	''' Chooses the direction attribute of the audio media. A media-level attribute wins over a
	''' session-level one, and the winning key is compared lower-cased, so the SendRecv text that
	''' GetSDPBody writes reads back as SendRecv.
	''' </summary>
	Private Shared Function GetMediaDirection(ByVal msg As SDPMessage, ByVal audioMedia As SDPMedia) As CodecDefinition.SessionDirection
		Dim sdpDirection As BaseField = Nothing
		Dim globalDirection As BaseField = msg.Fields.Find(AddressOf IsSDPDirection)
		sdpDirection = audioMedia.SubFields.Find(AddressOf IsSDPDirection)

		Dim direction As BaseField = Nothing
		If sdpDirection IsNot Nothing Then
			direction = sdpDirection
		ElseIf globalDirection IsNot Nothing Then
			direction = globalDirection
		Else
			direction = Nothing
		End If

		' With no direction at either level, control skips the Select and leaves the function
		' without a Return, so the caller receives the enum's default value.
		If direction IsNot Nothing Then
			Select Case CType(direction, SDPAttribute).KeyValue.Key.ToLowerInvariant()
				Case "sendrecv"
                    Return CodecDefinition.SessionDirection.SendRecv
				Case "sendonly"
                    Return CodecDefinition.SessionDirection.SendOnly
				Case "recvonly"
                    Return CodecDefinition.SessionDirection.RecvOnly
				Case "inactive"
                    Return CodecDefinition.SessionDirection.Inactive
				Case "active"
                    Return CodecDefinition.SessionDirection.Active
				' IsSDPDirection admits only the five keys above, so this branch serves only as a
				' default of SendRecv.
				Case Else
                    Return CodecDefinition.SessionDirection.SendRecv
			End Select
		End If
	End Function

	''' <summary>
	''' Resolves the address the remote side expects audio on. A connection field inside the audio
	''' media wins, the session-level connection address is used otherwise, and with neither present
	''' an ApplicationException is raised. The address comes back as text, and callers parse it into
	''' an IPAddress.
	''' </summary>
	Private Shared Function GetMediaIp(ByVal msg As SDPMessage, ByVal audioMedia As SDPMedia) As String
        Dim sdpConnection As BaseField = Nothing
        Dim globalConnection As BaseField = Nothing
        globalConnection = msg.Fields.Find(AddressOf IsSDPConnection)

        Dim globalIp As String = String.Empty
        Dim sdpIp As String = Nothing
        If globalConnection IsNot Nothing Then
            Using con As SDPConnection = DirectCast(globalConnection, SDPConnection)
                sdpIp = con.Address
            End Using
        End If

        sdpConnection = audioMedia.SubFields.Find(AddressOf IsSDPConnection)
        Dim ip As String = Nothing
        If sdpConnection IsNot Nothing Then
            Using con As SDPConnection = DirectCast(sdpConnection, SDPConnection)
                ip = con.Address
            End Using
        ElseIf sdpIp IsNot Nothing Then
            Return sdpIp
        Else
            Throw New ApplicationException("No connection IP in SDP")
        End If
        Return ip
    End Function
	''' <summary>
	''' Builds the remote RTP endpoint from the audio media's port and the resolved connection
	''' address. IPAddress.Parse accepts only literal addresses, so a host name in the connection
	''' field raises FormatException instead of being resolved.
	''' </summary>
	Public Shared Function GetRemoteEndPoint(ByVal sdp As String) As System.Net.IPEndPoint
        Dim msg As SDPMessage = GetSDPMessage(sdp)

        Dim audioMedia As SDPMedia = msg.FindMedia("audio")
        If audioMedia Is Nothing Then
            Throw New ApplicationException("No audio media embeded in SDP")
        End If

		Dim remoteIp As String = GetMediaIp(msg, audioMedia)

        ' The port is text on the media line and is converted to Integer here; a non-numeric port
        ' raises InvalidCastException.
        Dim remote As New IPEndPoint(System.Net.IPAddress.Parse(remoteIp), CType(audioMedia.Port, Integer))
        Return remote
	End Function
	''' <summary>
	''' Gets the first matching codec name as defined in the SDP
	''' </summary>
	Public Shared Function GetPreferredCodec(ByVal sdp As String) As String
		Dim msg As SDPMessage = GetSDPMessage(sdp)

		Dim audioMedia As SDPMedia = msg.FindMedia("audio")
		If audioMedia Is Nothing Then
			Throw New ApplicationException("No audio media embeded in SDP")
		End If
		' Formats are tried in the order they appear on the media line, and the first one that
		' maps to a name is returned. Example: formats 96 0 with rtpmap 96 opus/48000/2 return
		' OPUS; if 96 had neither an rtpmap nor a static mapping, 0 would give PCMU.
		For Each pt As String In audioMedia.MediaFormats
			Dim codec As String = GetCodecType(pt, audioMedia)
			If codec IsNot Nothing Then
				Return codec
			End If
		Next
		Log.General.WriteError("No supported / defined media formats found in SDP: {0}", sdp)
		' No exception is raised when nothing is recognised, so callers must handle Nothing.
		Return Nothing
	End Function

	''' <summary>
	''' Names the codec for one payload number. An rtpmap whose payload equals the format supplies
	''' the name. Without one, the static payload numbers 0, 4, 8, 9 and 18 are mapped directly, and
	''' any other number yields Nothing.
	''' </summary>
	Private Shared Function GetCodecType(ByVal mediaFormat As String, ByVal audioMedia As SDPMedia) As String
		Dim rtpMaps As List(Of BaseField) = audioMedia.SubFields.FindAll(AddressOf IsSDPRtpMap)
		If rtpMaps.Count > 0 Then
			For Each rtpMapAttrib As SDPAttribute In rtpMaps
				Log.General.WriteLine("Iterating all present RTP maps ({2} found) to find a match for Mediaformat {0}, current rtpMap={1}", mediaFormat, rtpMapAttrib.KeyValue.Value, rtpMaps.Count)

				If rtpMapAttrib.KeyValue.Value = mediaFormat Then
					Log.General.WriteLine("Match found, Mediaformat={0} / RtpMap={1}", mediaFormat, rtpMapAttrib.KeyValue.Value)
					'a=rtpmap:18 G729/8000
					Dim parts As String() = Split(rtpMapAttrib.KeyValueList(0).Key, "/")
					Dim codec As String = parts(0)
					' Upper-casing makes a lower-case rtpmap name such as opus come back as OPUS,
					' the same form the static table below returns.
					Return codec.ToUpperInvariant()
				End If
			Next
		End If
		Log.General.WriteLine("Didn't find an RTP map for media format {0}, we'll match internally using SELECT...CASE", mediaFormat)
		' This table covers 0, 4, 8, 9 and 18. The static fallbacks in GetCodecDefinitions and
		' GetBestFitCodecDefinition cover only 0, 8 and 9, so a G723 or G729 payload can be named
		' here and still produce no CodecDefinition there.
		Select Case mediaFormat
			Case "0"
				Log.General.WriteLine("Match found, Mediaformat={0} / Codec=PCMU", mediaFormat)
				Return "PCMU"
			Case "4"
				Log.General.WriteLine("Match found, Mediaformat={0} / Codec=G723", mediaFormat)
				Return "G723"
			Case "8"
				Log.General.WriteLine("Match found, Mediaformat={0} / Codec=PCMA", mediaFormat)
				Return "PCMA"
			Case "9"
				Log.General.WriteLine("Match found, Mediaformat={0} / Codec=G722", mediaFormat)
				Return "G722"
			Case "18"
				Log.General.WriteLine("Match found, Mediaformat={0} / Codec=G729", mediaFormat)
				Return "G729"
			Case Else
				Log.General.WriteWarning("No match found, undefined Mediaformat {0}", mediaFormat)
				Return Nothing
		End Select
	End Function
	''' <summary>
	''' Returns one CodecDefinition per audio payload it understands, in media-line order, all
	''' sharing one remote endpoint. Payloads with an rtpmap go through GetCustomFormat, and the
	''' ones it returns Nothing for are dropped silently. Payloads without any rtpmap are built from
	''' their static number, and only 0, 8 and 9 are handled that way. An SDP with no usable
	''' payloads gives an empty list rather than an exception.
	''' </summary>
	Public Shared Function GetCodecDefinitions(ByVal sdp As String) As List(Of CodecDefinition)
		Dim result As New List(Of CodecDefinition)()
		Dim msg As SDPMessage = GetSDPMessage(sdp)

		Dim audioMedia As SDPMedia = msg.FindMedia("audio")
		If audioMedia Is Nothing Then
			Throw New ApplicationException("No audio media embeded in SDP")
		End If

        ' Direction and endpoint are resolved once and shared by every definition built below.
        Dim direction As CodecDefinition.SessionDirection = GetMediaDirection(msg, audioMedia)

		Dim remoteIp As String = GetMediaIp(msg, audioMedia)

		Dim remote As New IPEndPoint(System.Net.IPAddress.Parse(remoteIp), CType(audioMedia.Port, Integer))
		' The rtpmap and fmtp attributes are collected once here. GetCustomFormat finds a
		' payload's fmtp in this list by its payload number.
		Dim rtpMaps As List(Of BaseField) = audioMedia.SubFields.FindAll(AddressOf IsSDPRtpMap)
		Dim fmtps As List(Of BaseField) = audioMedia.SubFields.FindAll(AddressOf IsSDPFmtpRtpMap)

		For Each format As String In audioMedia.MediaFormats
			' hasMatch records whether any rtpmap named this payload, even one that
			' GetCustomFormat rejected. Only payloads with no rtpmap at all reach the static
			' fallback, so an unsupported rtpmap on payload 0 does not turn into PCMU.
			Dim hasMatch As Boolean = False
			For Each rtpMapAttrib As SDPAttribute In rtpMaps
				If format = rtpMapAttrib.KeyValue.Value Then
					hasMatch = True
					Dim custom As CodecDefinition = GetCustomFormat(rtpMapAttrib, fmtps, direction, remote)
					If custom IsNot Nothing Then
						result.Add(custom)
					End If
				End If
			Next
			If Not hasMatch Then
				' Not sure which RTP map was used. Assume the static format
				Select Case format
					Case "0"
                        ' The payload number is reused as the RTP profile value, so the static
                        ' codec keeps the number the offer used.
                        Dim pcmu As CodecDefinition = CodecDefinition.CreateG711uCodec(CType(CUInt(format), RTPAVPProfile))
						pcmu.ConnectionEndpoint = remote
						result.Add(pcmu)
					Case "8"
                        Dim pcma As CodecDefinition = CodecDefinition.CreateG711aCodec(CType(CUInt(format), RTPAVPProfile))
						pcma.ConnectionEndpoint = remote
						result.Add(pcma)
					Case "9"
                        Dim g722 As CodecDefinition = CodecDefinition.CreateG722Codec(CType(CUInt(format), RTPAVPProfile))
						g722.ConnectionEndpoint = remote
						result.Add(g722)
				End Select
			End If
		Next
		Return result
	End Function

    ''' <summary>
    ''' Chooses the single codec for a call from the codec kinds this side supports. Opus, when
    ''' supported, wins at once. Otherwise a supported G722 beats the first G711 entry seen, and
    ''' PCMBigEndian is returned only when it is the sole supported kind. Example: formats 0 9 96
    ''' with rtpmaps PCMU, G722 and opus, and supported {G722, G711uLaw}. PCMU is held first, G722
    ''' then replaces it, and opus is skipped, so G722 is returned. If nothing qualifies, an
    ''' ApplicationException carrying the whole SDP is raised.
    ''' </summary>
    Public Shared Function GetBestFitCodecDefinition(ByVal sdp As String, ByVal supportedCodecs As List(Of CodecDefinition.Codecs)) As CodecDefinition
        If String.IsNullOrEmpty(sdp) Then
            Throw New ApplicationException("No SDP body")
        End If

		' Holds the best choice that does not end the search at once. It may hold a G711
		' definition as well as a G722 one.
		Dim g722Fallback As CodecDefinition = Nothing

        Dim msg As SDPMessage = GetSDPMessage(sdp)
        Dim audioMedia As SDPMedia = msg.FindMedia("audio")
        If audioMedia Is Nothing Then
            Throw New ApplicationException("No audio media embeded in SDP")
        End If

        Dim direction As CodecDefinition.SessionDirection = GetMediaDirection(msg, audioMedia)

        Dim remoteIp As String = GetMediaIp(msg, audioMedia)

        Dim remote As New IPEndPoint(System.Net.IPAddress.Parse(remoteIp), CType(audioMedia.Port, Integer))
        Dim rtpMaps As List(Of BaseField) = audioMedia.SubFields.FindAll(AddressOf IsSDPRtpMap)
        Dim fmtps As List(Of BaseField) = audioMedia.SubFields.FindAll(AddressOf IsSDPFmtpRtpMap)

        ' This loop has no per-format static fallback, unlike GetCodecDefinitions. Static payloads
        ' are considered only after the loop, and only when no rtpmap produced a candidate.
        For Each format As String In audioMedia.MediaFormats
            For Each rtpMapAttrib As SDPAttribute In rtpMaps
                If format = rtpMapAttrib.KeyValue.Value Then
                    Dim custom As CodecDefinition = GetCustomFormat(rtpMapAttrib, fmtps, direction, remote)

                    If custom IsNot Nothing Then
						' Opus returns at its first rtpmap match, so any G722 or G711 held from
						' earlier formats is discarded.
						If supportedCodecs.Contains(CodecDefinition.Codecs.Opus) AndAlso custom.Codec = CodecDefinition.Codecs.Opus Then
							Return custom
						End If
						' A supported G722 overwrites whatever is held, including a G711 taken
						' earlier, so G722 has priority whatever its place on the media line.
						If supportedCodecs.Contains(CodecDefinition.Codecs.G722) AndAlso custom.Codec = CodecDefinition.Codecs.G722 Then
							g722Fallback = custom
						End If
						' A-law or u-law is taken only when nothing is held yet, so the first G711
						' payload listed wins among them. This check does not consult
						' supportedCodecs.
						If custom.Codec = CodecDefinition.Codecs.G711aLaw OrElse custom.Codec = CodecDefinition.Codecs.G711uLaw Then
							If g722Fallback Is Nothing Then
								g722Fallback = custom
							End If
						End If
						' PCMBigEndian is returned at its first match, and only when the caller
						' supports exactly that one kind.
						If supportedCodecs.Count = 1 AndAlso supportedCodecs.Contains(CodecDefinition.Codecs.PCMBigEndian) AndAlso custom.Codec = CodecDefinition.Codecs.PCMBigEndian Then
							Return custom
						End If
					End If
                End If
            Next
        Next

		' Payload numbers on the media line are checked in the order 9, 8, 0 against
		' supportedCodecs, and the static number is reused as the profile value.
		If g722Fallback Is Nothing Then
			' Not sure which RTP map was used. Assume the static format
			If audioMedia.MediaFormats.Contains("9") AndAlso supportedCodecs.Contains(CodecDefinition.Codecs.G722) Then
				g722Fallback = CodecDefinition.CreateG722Codec(CType(9, RTPAVPProfile))
			ElseIf audioMedia.MediaFormats.Contains("8") AndAlso supportedCodecs.Contains(CodecDefinition.Codecs.G711aLaw) Then
				' PCMA 8 kHz, 64 kbps
				g722Fallback = CodecDefinition.CreateG711aCodec(CType(8, RTPAVPProfile))
			ElseIf audioMedia.MediaFormats.Contains("0") AndAlso supportedCodecs.Contains(CodecDefinition.Codecs.G711uLaw) Then
				' PCMU 8 kHz, 64 kbps
				g722Fallback = CodecDefinition.CreateG711uCodec(CType(0, RTPAVPProfile))
			End If

			' Static definitions start without endpoint or direction, so both are filled in here
			' to match the definitions built from an rtpmap.
			If g722Fallback IsNot Nothing Then
				g722Fallback.ConnectionEndpoint = remote
				g722Fallback.Direction = direction
			End If
		End If

		If g722Fallback IsNot Nothing Then
			Return g722Fallback
		Else
			Throw New ApplicationException(String.Format("No supported payloads - SDP {0}", sdp))
		End If
    End Function

    ''' <summary>
    ''' Turns one rtpmap attribute into a CodecDefinition, or Nothing when the encoding name or its
    ''' parameters are not handled. The rtpmap text splits on slashes into name and clock rate, plus
    ''' a bit rate in thousands and a channel count for PCM and PCMBIG. The payload number becomes
    ''' the RTP profile value, and every returned definition gets the given endpoint and direction.
    ''' The rate part is converted before any name is checked, so an rtpmap without a slash raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function GetCustomFormat(ByVal p As SDPAttribute, ByVal fmtps As List(Of BaseField), direction As CodecDefinition.SessionDirection, ByVal connectionEndpoint As IPEndPoint) As CodecDefinition
        Dim parts As String() = Split(p.KeyValueList(0).Key, "/")
        Dim codec As String = parts(0)
        Dim sampleRate As UInteger = CUInt(parts(1))
        ' Names are compared upper-cased, so the lower-case opus and speex that GetSDPBody writes
        ' match the cases below.
        Select Case codec.ToUpperInvariant()
            Case "PCMA"
                Dim a As CodecDefinition = CodecDefinition.CreateG711aCodec(CType(CUInt(p.KeyValue.Value), RTPAVPProfile))
                a.ConnectionEndpoint = connectionEndpoint
                a.Direction = direction
                Return a
            Case "PCMU"
                Dim u As CodecDefinition = CodecDefinition.CreateG711uCodec(CType(CUInt(p.KeyValue.Value), RTPAVPProfile))
                u.ConnectionEndpoint = connectionEndpoint
                u.Direction = direction
                Return u
            Case "G722"
                Dim u As CodecDefinition = CodecDefinition.CreateG722Codec(CType(CUInt(p.KeyValue.Value), RTPAVPProfile))
                u.ConnectionEndpoint = connectionEndpoint
                u.Direction = direction
                Return u
            Case "SPEEX"
                ' Speex is accepted only at 8000 or 16000 Hz, with bit rates of 15000 and 42400.
                ' Any other rate falls out of the Select and ends at Return Nothing.
                Select Case sampleRate
                    Case 8000UI
                        Dim spx As New CodecDefinition(CodecDefinition.Codecs.SPEEX, CType(CUInt(p.KeyValue.Value), RTPAVPProfile), sampleRate, 15000, 1UI)
                        spx.ConnectionEndpoint = connectionEndpoint
                        spx.Direction = direction
                        Return spx
                    Case 16000UI
                        Dim spx As New CodecDefinition(CodecDefinition.Codecs.SPEEX, CType(CUInt(p.KeyValue.Value), RTPAVPProfile), sampleRate, 42400, 1UI)
                        spx.ConnectionEndpoint = connectionEndpoint
                        spx.Direction = direction
                        Return spx
                End Select
            ' Only the exact name G729A matches here, so a plain G729 rtpmap yields Nothing.
            Case "G729A"
                Dim g729a As New CodecDefinition(CodecDefinition.Codecs.G729a, CType(CUInt(p.KeyValue.Value), RTPAVPProfile), 8000UI, 8000, 1UI)
                g729a.ConnectionEndpoint = connectionEndpoint
                g729a.Direction = direction
                Return g729a
            ' The G726 variants differ only in the bit rate carried in the name: G726-32 gives
            ' 32000. GetSDPBody writes the name from BitRate divided by 1000, so 32000 round-trips
            ' as G726-32.
            Case "G726-16"
                Dim g726 As New CodecDefinition(CodecDefinition.Codecs.G726, CType(CUInt(p.KeyValue.Value), RTPAVPProfile), 8000UI, 16000, 1UI)
                g726.ConnectionEndpoint = connectionEndpoint
                g726.Direction = direction
                Return g726
            Case "G726-24"
                Dim g726 As New CodecDefinition(CodecDefinition.Codecs.G726, CType(CUInt(p.KeyValue.Value), RTPAVPProfile), 8000UI, 24000, 1UI)
                g726.ConnectionEndpoint = connectionEndpoint
                g726.Direction = direction
                Return g726
            Case "G726-32"
                Dim g726 As New CodecDefinition(CodecDefinition.Codecs.G726, CType(CUInt(p.KeyValue.Value), RTPAVPProfile), 8000UI, 32000, 1UI)
                g726.ConnectionEndpoint = connectionEndpoint
                g726.Direction = direction
                Return g726
            Case "G726-40"
                Dim g726 As New CodecDefinition(CodecDefinition.Codecs.G726, CType(CUInt(p.KeyValue.Value), RTPAVPProfile), 8000UI, 40000, 1UI)
                g726.ConnectionEndpoint = connectionEndpoint
                g726.Direction = direction
                Return g726
            ' MPA needs an fmtp for the same payload. Without one, or with a mode other than
            ' single_channel, Nothing is returned. Layer, sample rate and bit rate come from the
            ' fmtp, and the rtpmap's rate part is ignored for this codec.
            Case "MPA"
                Dim fmtp As SDPAttribute = GetFmtp(fmtps, p.KeyValue.Value)
                If fmtp IsNot Nothing Then
                    Dim layer As String = GetAttributeValue(fmtp, "layer")
                    Dim sampleRateText As String = GetAttributeValue(fmtp, "samplerate")
                    Dim audiomode As String = GetAttributeValue(fmtp, "mode")
                    Dim bitrate As String = GetAttributeValue(fmtp, "bitrate")

                    Select Case audiomode.ToLowerInvariant()
                        Case "single_channel"
                            Dim mp3 As New CodecDefinition(CType(CUInt(p.KeyValue.Value), RTPAVPProfile), CInt(layer), CUInt(sampleRateText), CInt(bitrate), 1UI)
                            mp3.ConnectionEndpoint = connectionEndpoint
                            mp3.Direction = direction
                            Return mp3
                    End Select
                End If
            ' Opus is always built as two channels at 64000 bit/s, using the rtpmap's rate as its
            ' sample rate.
            Case "OPUS"
                Dim opus As New CodecDefinition(CodecDefinition.Codecs.Opus, CType(CUInt(p.KeyValue.Value), RTPAVPProfile), sampleRate, 64000, 2UI)
                opus.ConnectionEndpoint = connectionEndpoint
                opus.Direction = direction
                Return opus
            ' PCM carries its own bit rate and channel count in the rtpmap. PCM/48000/768/1 gives
            ' 48000 Hz, 768000 bit/s and one channel, and a missing third or fourth part raises
            ' IndexOutOfRangeException.
            Case "PCM"
                Dim pcm As New CodecDefinition(CodecDefinition.Codecs.PCM, CType(CUInt(p.KeyValue.Value), RTPAVPProfile), sampleRate, CInt(parts(2)) * 1000, CUInt(parts(3)))
                pcm.ConnectionEndpoint = connectionEndpoint
                pcm.Direction = direction
                Return pcm
            ' PCMBIG has the same layout as PCM and differs only in the codec kind.
            Case "PCMBIG"
                Dim pcm As New CodecDefinition(CodecDefinition.Codecs.PCMBigEndian, CType(CUInt(p.KeyValue.Value), RTPAVPProfile), sampleRate, CInt(parts(2)) * 1000, CUInt(parts(3)))
                pcm.ConnectionEndpoint = connectionEndpoint
                pcm.Direction = direction
                Return pcm
            ' AAC is accepted only through an fmtp with mode AAC-hbr, streamtype 5 and
            ' profile-level-id 16, which are the values GetSDPBody writes. The config value is
            ' then looked up in a fixed table that sets sample rate, channel count, LC or HE type
            ' and bit rate.
            Case "MPEG4-GENERIC"
                Dim fmtp As SDPAttribute = GetFmtp(fmtps, p.KeyValue.Value)
                If fmtp IsNot Nothing Then
                    Dim mode As String = GetAttributeValue(fmtp, "mode")
                    Select Case mode
                        Case "AAC-hbr"
                            Dim streamtype As String = GetAttributeValue(fmtp, "streamtype")
                            Dim profileLevelID As String = GetAttributeValue(fmtp, "profile-level-id")
                            If streamtype = "5" AndAlso profileLevelID = "16" Then
                                Dim config As String = GetAttributeValue(fmtp, "config")
                                Dim chanCount As UInteger
                                Dim sr As UInteger
                                Dim type As CodecDefinition.AACAudioType
                                Dim bitrate As Integer
                                ' Every entry is mono. LC entries use 24000 bit/s at sample rates
                                ' up to 24000 Hz and 64000 bit/s above that, and HE entries use
                                ' 32000 bit/s.
                                Select Case config
									Case "1408" ' 1408 7000cc800
										sr = 16000UI
										chanCount = 1UI
										type = CodecDefinition.AACAudioType.LC
										bitrate = 24000
									Case "1388" ' 1388 7100cc800
										sr = 22050UI
										chanCount = 1UI
										type = CodecDefinition.AACAudioType.LC
										bitrate = 24000
									Case "1308" ' 1308 7800cc800
										sr = 24000UI
										chanCount = 1UI
										type = CodecDefinition.AACAudioType.LC
										bitrate = 24000
									Case "1288" ' 1288 7900cc000 + Asc 2b8c00000
										sr = 32000UI
										chanCount = 1UI
										type = CodecDefinition.AACAudioType.LC
										bitrate = 64000
									Case "1208" ' 1208 7b00cc000
										sr = 44100UI
										chanCount = 1UI
										type = CodecDefinition.AACAudioType.LC
										bitrate = 64000
									Case "1188" ' 1188 7c00cc000
										sr = 48000UI
										chanCount = 1UI
										type = CodecDefinition.AACAudioType.LC
										bitrate = 64000
									Case "2C0A8800" ' 2C0A8800 + Asc 22100800
										sr = 32000UI
										chanCount = 1UI
										type = CodecDefinition.AACAudioType.HE
										bitrate = 32000
									Case "2B8A0800" ' 2B8A0800 + Asc 21080000
										sr = 44100UI
										chanCount = 1UI
										type = CodecDefinition.AACAudioType.HE
										bitrate = 32000
									Case "2B098800" ' 2B098800 + Asc 21088000
										sr = 48000UI
										chanCount = 1UI
										type = CodecDefinition.AACAudioType.HE
										bitrate = 32000
								End Select
                                ' Every table entry sets a positive rate, so sr stays zero only
                                ' when the config matched no entry, and the code then falls
                                ' through to Return Nothing.
                                If sr > 0 Then
                                    Dim ac As New CodecDefinition(CType(CUInt(p.KeyValue.Value), RTPAVPProfile), type, sr, bitrate, _
									config, chanCount)
                                    ac.ConnectionEndpoint = connectionEndpoint
                                    ac.Direction = direction
                                    Return ac
                                End If
                            End If
                    End Select
                End If
        End Select
        ' Reached by every unhandled name and by every case above that did not return.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first fmtp attribute whose payload number equals the given one, or Nothing.
    ''' </summary>
    Private Shared Function GetFmtp(ByVal fmtps As List(Of BaseField), ByVal rtpMap As String) As SDPAttribute
        For Each field As SDPAttribute In fmtps
            If field.KeyValue.Value = rtpMap Then
                Return field
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up a parameter of an attribute by name, ignoring case, and returns the value of the
    ''' first match, or Nothing when the parameter is absent.
    ''' </summary>
    Private Shared Function GetAttributeValue(ByVal attribute As SDPAttribute, ByVal key As String) As String
        For Each kv As AttributeKeyValue In attribute.KeyValueList
            If String.Equals(kv.Key, key, StringComparison.InvariantCultureIgnoreCase) Then
                Return kv.Value
            End If
        Next
        Return Nothing
    End Function
	''' <summary>
	''' Builds an SDP body offering the given codecs on the local receive endpoint. A new message
	''' gets the endpoint's address in its origin and connection fields, loses its control and range
	''' attributes, and has its audio media rewritten with the endpoint's port and one payload per
	''' codec in argument order. Nothing entries are skipped. A codec kind not listed, or MPA with
	''' more than one channel, raises NotImplementedException, and an endpoint that is neither IPv4
	''' nor IPv6 raises NotSupportedException.
	''' </summary>
	Public Shared Function GetSDPBody(ByVal receiveEndpoint As System.Net.IPEndPoint, ByVal direction As CodecDefinition.SessionDirection, ByVal includeDirection As Boolean, ByVal ParamArray audioCodecs As CodecDefinition()) As String
		Dim msg As SDPMessage = SDPMessage.Create(False, True)
		' Get properties we can change
		Dim origin As SDPOrigin = DirectCast(msg.Fields.Find(AddressOf IsSDPOrigin), SDPOrigin)
		origin.Version = origin.SessionID

		Dim sess As New SDPSession()
		sess.Name = "ZenreNo Audio Call"
		' Inserting at index 2 of the field list fixes where the session name appears in the
		' written message.
		msg.Fields.Insert(2, sess)

		' The origin and connection objects belong to the new message and are edited in place
		' below.
		Dim connection As SDPConnection = DirectCast(msg.Fields.Find(AddressOf IsSDPConnection), SDPConnection)

		' Create a copy of the existing fields for the codec merge process
		Dim existing As BaseField() = New BaseField(msg.Fields.Count - 1) {}
		msg.Fields.CopyTo(existing)

		' Remove any other unused codecs
		For Each field As BaseField In existing
			If TypeOf field Is SDPAttribute Then
				Dim attrib As SDPAttribute = DirectCast(field, SDPAttribute)
				' Only attributes keyed control or range are removed; every other field of the new
				' message is kept.
				If attrib.KeyValue.Key = "control" Then
					msg.Fields.Remove(attrib)
				ElseIf attrib.KeyValue.Key = "range" Then
					msg.Fields.Remove(attrib)
				End If
			End If
		Next

		' The same address goes into both the origin and the connection field, tagged IP4 or IP6
		' from the endpoint's address family.
		Select Case receiveEndpoint.AddressFamily
			Case System.Net.Sockets.AddressFamily.InterNetwork
				connection.Address = receiveEndpoint.Address.ToString()
				connection.AddressType = "IP4"
				origin.Address = receiveEndpoint.Address.ToString()
				origin.AddressType = "IP4"
				Exit Select
			Case System.Net.Sockets.AddressFamily.InterNetworkV6
				connection.Address = receiveEndpoint.Address.ToString()
				connection.AddressType = "IP6"
				origin.Address = receiveEndpoint.Address.ToString()
				origin.AddressType = "IP6"
				Exit Select
			Case Else
				Throw New System.NotSupportedException()
		End Select

		' The audio media section is taken from the created message rather than added here, and
		' its absence raises ApplicationException.
		Dim audio As SDPMedia = msg.FindMedia("audio")
		If audio Is Nothing Then
			Throw New ApplicationException("No audio media embeded in SDP")
		End If

		audio.Port = CStr(receiveEndpoint.Port)
		' Clearing the format list drops any payloads the new message carried. The codecs below
		' then make up the list, and their order is the order offered.
		audio.MediaFormats.Clear()

		For Each audioCodec As CodecDefinition In audioCodecs
			' A Nothing entry is skipped before its payload number is written, so it leaves no
			' trace in the body.
			If audioCodec Is Nothing Then
				Continue For
			End If

			' The payload number is written both on the media line and as the rtpmap key, and that
			' shared number is how the reading methods pair the two.
			audio.MediaFormats.Add(CStr(CUInt(audioCodec.Payload)))

			Dim attrib As New SDPAttribute()
			Dim kvp As New AttributeKeyValue()
			attrib.IsProperty = False
			kvp.Key = "rtpmap"
			kvp.Value = CStr(CUInt(audioCodec.Payload))
			attrib.KeyValue = kvp

			' The encoding text after the payload number depends on the codec kind. G711, G722 and
			' G729a always state 8000, MPA states 90000, and Speex, PCM, PCMBIG, Opus and AAC use
			' the codec's own sample rate.
			Select Case audioCodec.Codec
				Case CodecDefinition.Codecs.G711aLaw
					Dim extra As New AttributeKeyValue()
					extra.Key = "PCMA/8000"
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

				Case CodecDefinition.Codecs.G711uLaw
					Dim extra As New AttributeKeyValue()
					extra.Key = "PCMU/8000"
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

				Case CodecDefinition.Codecs.G722
					Dim extra As New AttributeKeyValue()
					extra.Key = "G722/8000"
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

				Case CodecDefinition.Codecs.SPEEX
					Dim extra As New AttributeKeyValue()
					extra.Key = "speex/" & CStr(audioCodec.SampleRate)
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

				Case CodecDefinition.Codecs.G729a
					Dim extra As New AttributeKeyValue()
					extra.Key = "G729a/8000"
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

				Case CodecDefinition.Codecs.G726
					Dim extra As New AttributeKeyValue()
					' BitRate / 1000 is floating division, so 16000 prints as 16 and the name
					' reads G726-16/8000.
					extra.Key = String.Format("G726-{0}/8000", audioCodec.BitRate / 1000)
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

				Case CodecDefinition.Codecs.MPA
					Dim extra As New AttributeKeyValue()
					extra.Key = "MPA/90000"
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

					Dim fmtp As New SDPAttribute()
					Dim kvp2 As New AttributeKeyValue()
					fmtp.IsProperty = False
					kvp2.Key = "fmtp"
					kvp2.Value = CStr(CUInt(audioCodec.Payload))
					fmtp.KeyValue = kvp2

					Dim extra2 As New AttributeKeyValue()
                    Dim channelMode As String
					' Only mono MPA can be described. The fmtp written below carries the layer,
					' samplerate, mode and bitrate parameters that GetCustomFormat reads back
					' through GetAttributeValue.
					If audioCodec.Channels = 1 Then
                        channelMode = "single_channel"
					Else
						Throw New NotImplementedException()
					End If

                    extra2.Key = String.Format("layer={0}; samplerate={1}; mode={2}; bitrate={3}", audioCodec.MpegLayer, audioCodec.SampleRate, channelMode, audioCodec.BitRate)
					fmtp.KeyValueList.Add(extra2)
					audio.SubFields.Add(fmtp)

				Case CodecDefinition.Codecs.PCM
					Dim extra As New AttributeKeyValue()
					' The layout is rate/kbit/channels, which GetCustomFormat splits on slashes.
					' For example, 48000 Hz, 768000 bit/s and one channel give PCM/48000/768/1.
					extra.Key = String.Format("PCM/{0}/{1}/{2}", audioCodec.SampleRate, audioCodec.BitRate / 1000, audioCodec.Channels)
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

				Case CodecDefinition.Codecs.PCMBigEndian
					Dim extra As New AttributeKeyValue()
					extra.Key = String.Format("PCMBIG/{0}/{1}/{2}", audioCodec.SampleRate, audioCodec.BitRate / 1000, audioCodec.Channels)
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

				Case CodecDefinition.Codecs.Opus
					Dim extra As New AttributeKeyValue()
					' Opus is always announced with two channels, matching the two-channel
					' definition GetCustomFormat builds.
					extra.Key = "opus/" & CStr(audioCodec.SampleRate) & "/2"
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

				Case CodecDefinition.Codecs.AAC
					' constantduration in the fmtp becomes 1024 for LC and 2048 for HE, and stays
					' 0 for any other type.
					Dim framelen As Integer = 0
					Select Case audioCodec.AACProfile
						Case CodecDefinition.AACAudioType.LC
							framelen = 1024
						Case CodecDefinition.AACAudioType.HE
							framelen = 2048
					End Select
                    ' streamtype 5, profile-level-id 16 and mode AAC-hbr are exactly the values
                    ' GetCustomFormat requires before it reads the config. This fmtp therefore
                    ' parses back into an AAC definition whenever its config is in that method's
                    ' table.
                    Dim profileID As Integer = 16
                    Dim extra As New AttributeKeyValue()
					' The rtpmap carries only sample rate and channel count; the config
					' identifying the AAC setup travels in the fmtp.
					extra.Key = String.Format("mpeg4-generic/{0}/{1}", audioCodec.SampleRate, audioCodec.Channels)
					attrib.KeyValueList.Add(extra)
					audio.SubFields.Add(attrib)

					Dim fmtp As New SDPAttribute()
					Dim kvp2 As New AttributeKeyValue()
					fmtp.IsProperty = False
					kvp2.Key = "fmtp"
					kvp2.Value = CStr(CUInt(audioCodec.Payload))
					fmtp.KeyValue = kvp2

                    Dim extra2 As New AttributeKeyValue()
                    extra2.Key = String.Format("streamtype=5; profile-level-id={0}; mode={1}; config={2}; constantduration={3}; sizelength=13; indexlength=3; indexdeltalength=3", profileID, "AAC-hbr", audioCodec.AACConfig, framelen)
					fmtp.KeyValueList.Add(extra2)
					audio.SubFields.Add(fmtp)
				Case Else
					Throw New NotImplementedException()
			End Select
		Next

		' Add SilenceSupression attribute
		Dim silenceSupp As New SDPAttribute()
		' The silenceSupp attribute with value off - - - - is appended after the codec attributes
		' whatever codecs were given.
		Dim ssKv As New AttributeKeyValue()
		silenceSupp.IsProperty = False
		ssKv.Key = "silenceSupp"
		ssKv.Value = "off - - - -"
		silenceSupp.KeyValue = ssKv
		audio.SubFields.Add(silenceSupp)

		' The direction is written from the enum name, for example SendRecv, and GetMediaDirection
		' lower-cases it when reading, so it round-trips. It is marked IsProperty, unlike the
		' key/value attributes above.
		If includeDirection Then
			Dim dirattrib As New SDPAttribute()
			Dim diravalue As New AttributeKeyValue()
			dirattrib.IsProperty = True
			diravalue.Key = direction.ToString()
			dirattrib.KeyValue = diravalue
			audio.SubFields.Add(dirattrib)
		End If

		' The body text is taken before the message is disposed.
		Dim body As String = msg.ToString()
		msg.Dispose()
		Return body
	End Function

    ''' <summary>
    ''' Returns the given codecs in order, followed by extra ones the offer should also carry. G722
    ''' on payload 9 is added when Opus is present without G722, then PCMA on 8 and PCMU on 0 unless
    ''' each is already present. Example: [Opus] becomes [Opus, G722/9, PCMA/8, PCMU/0], and [PCMU,
    ''' PCMA] comes back unchanged.
    ''' </summary>
    Private Shared Function GetAudioCodecsWithFallback(ByVal codecs As CodecDefinition()) As CodecDefinition()
        Dim curSupport As New List(Of CodecDefinition.Codecs)()
        Dim fallbacks As New List(Of CodecDefinition)()
        For Each codec As CodecDefinition In codecs
            curSupport.Add(codec.Codec)
			fallbacks.Add(codec)
        Next

		If curSupport.Contains(CodecDefinition.Codecs.Opus) AndAlso Not curSupport.Contains(CodecDefinition.Codecs.G722) Then
            fallbacks.Add(CodecDefinition.CreateG722Codec(CType(9, RTPAVPProfile)))
        End If
        If Not curSupport.Contains(CodecDefinition.Codecs.G711aLaw) Then
            fallbacks.Add(CodecDefinition.CreateG711aCodec(CType(8, RTPAVPProfile)))
        End If
        If Not curSupport.Contains(CodecDefinition.Codecs.G711uLaw) Then
            fallbacks.Add(CodecDefinition.CreateG711uCodec(CType(0, RTPAVPProfile)))
        End If
        Return fallbacks.ToArray()
    End Function


	''' <summary>
	''' Offers the codecs plus the G722 and G711 fallbacks, and always includes the direction
	''' attribute.
	''' </summary>
	Public Shared Function GetSDPBody(ByVal receiveEndpoint As System.Net.IPEndPoint, ByVal direction As CodecDefinition.SessionDirection, ByVal ParamArray audioCodecs As CodecDefinition()) As String
        Dim fallbacks As CodecDefinition() = GetAudioCodecsWithFallback(audioCodecs)
		Return GetSDPBody(receiveEndpoint, direction, True, fallbacks)
	End Function

	''' <summary>
	''' Offers exactly the given codecs with no fallbacks added; the direction attribute is still
	''' included.
	''' </summary>
	Public Shared Function GetSDPBodyNoCodecFallback(ByVal receiveEndpoint As System.Net.IPEndPoint, ByVal direction As CodecDefinition.SessionDirection, ByVal ParamArray audioCodecs As CodecDefinition()) As String
		Return GetSDPBody(receiveEndpoint, direction, True, audioCodecs)
	End Function

	''' <summary>
	''' The Is* predicates are passed to List.Find and FindAll. On a field that does not match, each
	''' one ends without a Return and so yields False.
	''' </summary>
	Private Shared Function IsSDPConnection(ByVal f As BaseField) As Boolean
		If f.FieldType = FieldTypes.Connection Then
			Return True
        End If
    End Function
	Private Shared Function IsSDPOrigin(ByVal f As BaseField) As Boolean
		If f.FieldType = FieldTypes.Origin Then
			Return True
        End If
    End Function
	Private Shared Function IsSDPRtpMap(ByVal f As BaseField) As Boolean
		' AndAlso keeps the cast to SDPAttribute from running on fields that are not attributes.
		If f.FieldType = FieldTypes.Attribute AndAlso CType(f, SDPAttribute).KeyValue.Key = "rtpmap" Then
			Return True
        End If
    End Function
    ''' <summary>
    ''' Direction keys are compared lower-cased, so any capitalisation of the five direction words
    ''' counts.
    ''' </summary>
    Private Shared Function IsSDPDirection(ByVal f As BaseField) As Boolean
		If f.FieldType = FieldTypes.Attribute Then
			Select Case CType(f, SDPAttribute).KeyValue.Key.ToLowerInvariant()
				Case "sendrecv", "sendonly", "recvonly", "inactive", "active"
					Return True
            End Select
		End If
    End Function
    Private Shared Function IsSDPFmtpRtpMap(ByVal f As BaseField) As Boolean
		If f.FieldType = FieldTypes.Attribute AndAlso CType(f, SDPAttribute).KeyValue.Key = "fmtp" Then
			Return True
        End If
    End Function

#End Region
#Region "Audio Helpers"

	''' <summary>
	''' Converts Ansi or IEEE Float samples to PCM Short
	''' </summary>
	Friend Shared Function ConvertFloatTo16bitData(ByVal samples As Single()) As Byte()
            ' Samples are expected on the 16-bit scale already: each is clamped to -32768..32767
            ' and rounded by CShort, not scaled. Example: 40000.0 becomes 32767, 0.5 becomes 0 and
            ' 1.5 becomes 2, because CShort rounds halves to even.
            Dim SHORT_MAXVALUE As Single = 32767
            Dim SHORT_MINVALUE As Single = -32768
        Using ws As New MemoryStream()
            Using bw As New BinaryWriter(ws)
                For Each sample As Single In samples
                    If sample > 0 Then
                        bw.Write(CShort(Math.Min(sample, SHORT_MAXVALUE)))
                    Else
                        bw.Write(CShort(Math.Max(sample, SHORT_MINVALUE)))
                    End If
                Next
                ' BinaryWriter writes each Short as two little-endian bytes, so the result is
                ' twice the sample count in length.
                Return ws.ToArray()
            End Using
        End Using
    End Function

	''' <summary>
	''' Converts 16 bit PCM Short data to IEE Float for processing
	''' </summary>
	Friend Shared Function Convert16bitToFloatData(ByVal samples As Byte()) As Single()
		' Reverses ConvertFloatTo16bitData. Each little-endian byte pair becomes one Single with
		' the same numeric value, with no scaling to -1..1. An odd byte count leaves one byte at
		' the end, and ReadInt16 then raises EndOfStreamException.
		Dim data As New List(Of Single)()
		Using ws As New MemoryStream(samples)
			Using bw As New BinaryReader(ws)
				While ws.Position < ws.Length
					Dim value As Short = bw.ReadInt16()
					data.Add(CType(value, Single))
				End While
			End Using
		End Using
		Return data.ToArray()
	End Function


    ''' <summary>
    ''' Returns the AAC config string the encoder reports for the given profile, SBR flag, channel
    ''' count, sample rate and bit rate. The encoder is set up for 16-bit input, raw output and a
    ''' 1400-byte maximum packet. A failed Init is logged as an error, and the encoder's
    ''' ConfigParameter is returned either way. The encoder is disposed when the Using block ends.
    ''' </summary>
    Public Shared Function GetAACConfig(ByVal profile As StreamCoders.Encoder.AACProfiles, ByVal sbr As Boolean, ByVal channels As Integer, ByVal sampleRate As Integer, ByVal bitRate As Integer) As String

        Using encoder As New StreamCoders.Encoder.AACEncoder
            encoder.InputBitsPerSample = 16
            encoder.MaxPacketSize = 1400
            encoder.InputChannels = channels
            encoder.InputSampleFrequency = sampleRate
            encoder.OutputBitrate = bitRate
            encoder.OutputFormat = StreamCoders.Encoder.AACFormats.RAW
            encoder.Profile = profile
            encoder.SBR = sbr
            If Not encoder.Init Then
                AudioControl.Log.WriteError(String.Format("Failed to init encoder for AAC Format Profile:{0}, 16 bit {1} channels, SR:{2} - Config:{3}", encoder.Profile, channels, encoder.InputSampleFrequency, encoder.ConfigParameter))
            Else
                AudioControl.Log.WriteVerbose(String.Format("AAC Format Profile:{0},16 bit {1} channels, SR:{2} - Config:{3}", encoder.Profile, channels, encoder.InputSampleFrequency, encoder.ConfigParameter))
            End If
            Return encoder.ConfigParameter
        End Using

    End Function

    ''' <summary>
    ''' Keys ASIO channels by name as the device lists below number them: SOMETIMES ASIO sidplay
    ''' out the same device under multiple channels, so the second of a name gets " (2)", the
    ''' third " (3)", and so on. The keys are case-sensitive.
    ''' </summary>
    Friend Shared Function ChannelsByName(ByVal channels As IEnumerable(Of BlueWave.Interop.Asio.Channel)) As Dictionary(Of String, BlueWave.Interop.Asio.Channel)
        ' When a name is taken, numbering starts at 2 and climbs past any suffix already used.
        ' Channels named Mic, Mic, Mic give Mic, Mic (2), Mic (3). If a channel actually named Mic
        ' (2) came first, the second Mic becomes Mic (3).
        Dim result As New Dictionary(Of String, BlueWave.Interop.Asio.Channel)
        For Each chan In channels
            Dim name As String = chan.Name
            If result.ContainsKey(name) Then
                Dim suffix As Integer = 2
                While result.ContainsKey(name & " (" & suffix & ")")
                    suffix += 1
                End While
                name &= " (" & suffix & ")"
            End If
            ' Add cannot collide here, because the loop above stops only on a free name.
            result.Add(name, chan)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Lists capture devices keyed by display name, ASIO input channels first and wave inputs
    ''' second, in one dictionary. ASIO channels are keyed ASIO: plus the channel name and always
    ''' count as one channel. Wave inputs keep their own name and are added only if a separate mono
    ''' WaveInput can open them. Duplicate keys get the same (2), (3) numbering as ChannelsByName,
    ''' also appended to Details. Each device has its own Try, so a failing device is logged and
    ''' skipped without ending the scan.
    ''' </summary>
    Public Shared Function GetWaveInDeviceChannels(ByVal asioDriver As Asio, ByVal progresscallback As AudioControl.SoundProgressCheck) As Dictionary(Of String, AudioControl.WaveInDeviceInfo)
        Dim result As New Dictionary(Of String, AudioControl.WaveInDeviceInfo)()
        Dim currentStage = 0

        If (asioDriver IsNot Nothing) Then
            For Each Channnel As BlueWave.Interop.Asio.Channel In asioDriver.Driver.InputChannels
                currentStage += 1
                ' When given, the callback receives one progress line per channel with the running
                ' position and total. currentStage is reset before the wave pass, so both passes
                ' count from 1.
                If progresscallback IsNot Nothing Then
                    progresscallback.Invoke(String.Format("Checking ASIO input channel {0} of {1}", currentStage, asioDriver.Driver.InputChannels.Length))
                End If
                Try
                    Dim chInfo As New AudioControl.WaveInDeviceInfo()
                    chInfo.Details = "ASIO Device: " & Channnel.Name
                    chInfo.Channels = 1
                    Log.General.WriteVerbose("ASIO Input '{0}'.", Channnel.Name)
                    Dim devicename As String = "ASIO:" & Channnel.Name
                    If result.ContainsKey(devicename) Then
                        Dim test As Integer = 2
                        While result.ContainsKey(String.Format("{0} ({1})", devicename, test))
                            test += 1
                        End While
                        chInfo.Details = chInfo.Details & " (" & test & ")"
                        result.Add(String.Format("{0} ({1})", devicename, test), chInfo)
                    Else
                        result.Add(devicename, chInfo)
                    End If

                Catch x As Exception
                    Log.General.WriteError("Failed to add ASIO Device: '{0}' - {1}", Channnel.Name, x.ToString)
                End Try
            Next
        End If
        currentStage = 0
        ' This instance only reads the device list; each device is probed with an instance of its
        ' own.
        Dim wavein As StreamCoders.Wave.WaveInput = New StreamCoders.Wave.WaveInput()

        Try
            Dim channels As List(Of StreamCoders.Devices.AudioDeviceInfo) = wavein.Devices
            If channels IsNot Nothing Then
                For Each channel In channels
                    currentStage += 1
                    If progresscallback IsNot Nothing Then
                        progresscallback.Invoke(String.Format("Checking wave input channel {0} of {1}", currentStage, channels.Count))
                    End If
                    Try

                        If channel.Index <> UInteger.MaxValue Then ' Skips default directsoundin device
                            Dim chInfo As New AudioControl.WaveInDeviceInfo()
                            chInfo.Details = channel.Name
                            ' A device reporting more than 32 channels is listed as two channels;
                            ' any other count is kept as reported.
                            If channel.Channels > 32 Then
                                chInfo.Channels = 2
                            Else
                                chInfo.Channels = channel.Channels
                            End If

                            chInfo.InputTypes = AudioControl.WaveInDeviceInfo.InputType.Wave
                            Dim supportsFormat As Boolean
                            ' The probe opens the device by name in mono and closes it at once. A
                            ' failed Init or OpenDevice excludes the device, while a device
                            ' lacking the 16-bit 48 kHz format flag is still listed, with a
                            ' warning.
                            Using wi As New StreamCoders.Wave.WaveInput()
                                wi.Channels = 1
                                If wi.Init() Then
                                    supportsFormat = wi.OpenDevice(channel.Name)
                                Else
                                    supportsFormat = False
                                End If
                                wi.CloseDevice()
                            End Using

                            If supportsFormat Then
                                If (channel.Formats And StreamCoders.Devices.AudioFormatFlags.S16_48kHz) <> StreamCoders.Devices.AudioFormatFlags.S16_48kHz Then
                                    Log.General.WriteWarning("Input '{0}'. {1} channels. Formats:{2}, Supports:{3} (48k 16 bit audio not supported)", channel.Name, channel.Channels, channel.Formats, channel.Supports)
                                End If
                                Log.General.WriteVerbose("Input '{0}'. {1} channels. Formats:{2}, Supports:{3}", channel.Name, channel.Channels, channel.Formats, channel.Supports)

                                If result.ContainsKey(channel.Name) Then
                                    Dim test As Integer = 2
                                    While result.ContainsKey(String.Format("{0} ({1})", channel.Name, test))
                                        test += 1
                                    End While
                                    chInfo.Details = chInfo.Details & " (" & test & ")"
                                    result.Add(String.Format("{0} ({1})", channel.Name, test), chInfo)
                                Else
                                    result.Add(channel.Name, chInfo)
                                End If
                            Else
                                Log.General.WriteWarning("Ignoring WAVE Input '{0}'. {1} channels. - unable to open", channel.Name, channel.Channels)
                            End If
                        End If
                    Catch x As Exception
                        Log.General.WriteError("Failed to add Device: '{0}' - {1}", channel.Name, x.ToString)
                    End Try
                Next
            End If

            ' The enumerating instance is closed inside the Try and disposed in Finally, so it is
            ' released even when reading the device list throws.
            wavein.CloseDevice()
        Finally
            If wavein IsNot Nothing Then
                wavein.Dispose()
            End If
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Overload without a progress callback; with no ASIO driver, only wave inputs are listed.
    ''' </summary>
    Public Shared Function GetWaveInDeviceChannels(Optional ByVal asioDriver As Asio = Nothing) As Dictionary(Of String, AudioControl.WaveInDeviceInfo)
        Return GetWaveInDeviceChannels(asioDriver, Nothing)
    End Function
    ''' <summary>
    ''' Works like GetWaveInDeviceChannels for playback devices, with ASIO output channels first and
    ''' wave outputs second, and the same keys, suffixes and open probe. A missing 16-bit 48 kHz
    ''' flag is logged as verbose rather than as a warning, and no input type is set.
    ''' </summary>
    Public Shared Function GetWaveOutDeviceChannels(ByVal asioDriver As Asio, ByVal progresscallback As AudioControl.SoundProgressCheck) As Dictionary(Of String, AudioControl.WaveOutDeviceInfo)
        Dim result As New Dictionary(Of String, AudioControl.WaveOutDeviceInfo)()
        Dim currentStage = 0

        If (asioDriver IsNot Nothing) Then
            For Each Channnel As BlueWave.Interop.Asio.Channel In asioDriver.Driver.OutputChannels
                currentStage += 1
                If progresscallback IsNot Nothing Then
                    progresscallback.Invoke(String.Format("Checking ASIO output channel {0} of {1}", currentStage, asioDriver.Driver.OutputChannels.Length))
                End If
                Try
                    Dim chInfo As New AudioControl.WaveOutDeviceInfo()
                    chInfo.Details = "ASIO Device: " & Channnel.Name
                    chInfo.Channels = 1
                    Log.General.WriteVerbose("ASIO Output '{0}'.", Channnel.Name)
                    Dim devicename As String = "ASIO:" & Channnel.Name
                    If result.ContainsKey(devicename) Then
                        Dim test As Integer = 2
                        While result.ContainsKey(String.Format("{0} ({1})", devicename, test))
                            test += 1
                        End While
                        chInfo.Details = chInfo.Details & " (" & test & ")"
                        result.Add(String.Format("{0} ({1})", devicename, test), chInfo)
                    Else
                        result.Add(devicename, chInfo)
                    End If


                Catch x As Exception
                    Log.General.WriteError("Failed to add ASIO Device: '{0}' - {1}", Channnel.Name, x.ToString)
                End Try
            Next
        End If
        currentStage = 0
        Dim waveout As StreamCoders.Wave.WaveOutput = New StreamCoders.Wave.WaveOutput()

        Try

            Dim channels As List(Of StreamCoders.Devices.AudioDeviceInfo) = waveout.Devices
            If channels IsNot Nothing Then
                For Each channel In channels
                    currentStage += 1
                    If progresscallback IsNot Nothing Then
                        progresscallback.Invoke(String.Format("Checking wave output channel {0} of {1}", currentStage, channels.Count))
                    End If
                    Try

                        If channel.Index <> UInteger.MaxValue Then ' Skips default directsound device
                            Dim chInfo As New AudioControl.WaveOutDeviceInfo()
                            chInfo.Details = channel.Name

                            If channel.Channels > 32 Then
                                chInfo.Channels = 2
                            Else
                                chInfo.Channels = channel.Channels
                            End If

                            Dim supportsFormat As Boolean
                            Using wi As New StreamCoders.Wave.WaveOutput()
                                wi.Channels = 1
                                If wi.Init() Then
                                    supportsFormat = wi.OpenDevice(channel.Name)
                                Else
                                    supportsFormat = False
                                End If
                                wi.CloseDevice()
                            End Using

                            If supportsFormat Then
                                If (channel.Formats And StreamCoders.Devices.AudioFormatFlags.S16_48kHz) <> StreamCoders.Devices.AudioFormatFlags.S16_48kHz Then
                                    Log.General.WriteVerbose("Output '{0}'. {1} channels. Formats:{2}, Supports:{3} (48k 16 bit audio not supported)", channel.Name, channel.Channels, channel.Formats, channel.Supports)
                                End If
                                Log.General.WriteVerbose("Output '{0}'. {1} channels. Formats:{2}, Supports:{3}", channel.Name, channel.Channels, channel.Formats, channel.Supports)

                                If result.ContainsKey(channel.Name) Then
                                    Dim test As Integer = 2
                                    While result.ContainsKey(String.Format("{0} ({1})", channel.Name, test))
                                        test += 1
                                    End While
                                    chInfo.Details = chInfo.Details & " (" & test & ")"
                                    result.Add(String.Format("{0} ({1})", channel.Name, test), chInfo)
                                Else
                                    result.Add(channel.Name, chInfo)
                                End If
                            Else
                                Log.General.WriteWarning("Ignoring WAVE Output '{0}'. {1} channels. - unable to open", channel.Name, channel.Channels)
                            End If
                        End If

                    Catch x As Exception
                        Log.General.WriteError("Failed to add Device: '{0}' - {1}", channel.Name, x.ToString)
                    End Try
                Next
            End If

            waveout.CloseDevice()
        Finally
            If waveout IsNot Nothing Then
                waveout.Dispose()
            End If
        End Try
        Return result

    End Function
    ''' <summary>
    ''' Overload without a progress callback; with no ASIO driver, only wave outputs are listed.
    ''' </summary>
    Public Shared Function GetWaveOutDeviceChannels(Optional ByVal asioDriver As Asio = Nothing) As Dictionary(Of String, AudioControl.WaveOutDeviceInfo)
        Return GetWaveOutDeviceChannels(asioDriver, Nothing)
    End Function

    ''' <summary>
    ''' Tells whether each requested (device key, value) pair in inputs and outputs is met. A device
    ''' meets a pair when its key equals the pair's key and its channel count is strictly greater
    ''' than the value. Keys are built as in GetWaveInDeviceChannels and GetWaveOutDeviceChannels,
    ''' so keys taken from those dictionaries can be passed in. Example: an ASIO channel counts as
    ''' 1, so (ASIO:Line, 0) is met and (ASIO:Line, 1) is not.
    ''' </summary>
    Public Shared Function CheckDeviceChannels(ByVal asioDriver As Asio, ByVal inputs As List(Of KeyValuePair(Of String, Integer)), ByVal outputs As List(Of KeyValuePair(Of String, Integer))) As Boolean
        Dim inputResults As New List(Of KeyValuePair(Of String, Integer))()
        Dim outputResults As New List(Of KeyValuePair(Of String, Integer))()

        ' These dictionaries also receive the wave devices in the passes below, so ASIO and wave
        ' keys share one suffix numbering, as they do in the listing methods.
        Dim asio_in_channels As New Dictionary(Of String, AudioControl.WaveInDeviceInfo)()
        Dim asio_out_channels As New Dictionary(Of String, AudioControl.WaveOutDeviceInfo)()
        If (asioDriver IsNot Nothing) Then
            For Each Channnel As BlueWave.Interop.Asio.Channel In asioDriver.Driver.InputChannels
                Try
                    Dim chInfo As New AudioControl.WaveInDeviceInfo()
                    chInfo.Details = "ASIO Device: " & Channnel.Name
                    chInfo.Channels = 1
                    Log.General.WriteVerbose("ASIO Output '{0}'.", Channnel.Name)
                    Dim devicename As String = "ASIO:" & Channnel.Name
                    If asio_in_channels.ContainsKey(devicename) Then
                        Dim test As Integer = 2
                        While asio_in_channels.ContainsKey(String.Format("{0} ({1})", devicename, test))
                            test += 1
                        End While
                        chInfo.Details = chInfo.Details & " (" & test & ")"
                        devicename = String.Format("{0} ({1})", devicename, test)
                        asio_in_channels.Add(devicename, chInfo)
                    Else
                        asio_in_channels.Add(devicename, chInfo)
                    End If
                    ' Exit For stops at the first pair this device meets, so one device satisfies
                    ' at most one requested pair.
                    For Each devnameChannelcount As KeyValuePair(Of String, Integer) In inputs
                        If devnameChannelcount.Key = devicename AndAlso chInfo.Channels > devnameChannelcount.Value Then
                            inputResults.Add(devnameChannelcount)
                            Exit For
                        End If
                    Next
                    ' Once every input pair is met, the remaining ASIO inputs are skipped. With an
                    ' empty inputs list this happens right after the first channel.
                    If inputResults.Count = inputs.Count Then
                        Exit For
                    End If
                Catch x As Exception

                End Try
            Next
            For Each Channnel As BlueWave.Interop.Asio.Channel In asioDriver.Driver.OutputChannels
                Try
                    Dim chInfo As New AudioControl.WaveOutDeviceInfo()
                    chInfo.Details = "ASIO Device: " & Channnel.Name
                    chInfo.Channels = 1
                    Log.General.WriteVerbose("ASIO Output '{0}'.", Channnel.Name)
                    Dim devicename As String = "ASIO:" & Channnel.Name
                    If asio_out_channels.ContainsKey(devicename) Then
                        Dim test As Integer = 2
                        While asio_out_channels.ContainsKey(String.Format("{0} ({1})", devicename, test))
                            test += 1
                        End While
                        chInfo.Details = chInfo.Details & " (" & test & ")"
                        devicename = String.Format("{0} ({1})", devicename, test)
                        asio_out_channels.Add(devicename, chInfo)
                    Else
                        asio_out_channels.Add(devicename, chInfo)
                    End If
                    For Each devnameChannelcount As KeyValuePair(Of String, Integer) In outputs
                        If devnameChannelcount.Key = devicename AndAlso chInfo.Channels > devnameChannelcount.Value Then
                            outputResults.Add(devnameChannelcount)
                            Exit For
                        End If

                    Next
                    If outputResults.Count = outputs.Count Then
                        Exit For
                    End If
                Catch x As Exception

                End Try
            Next
        End If
        ' Returns early when the ASIO channels alone meet every pair, so the wave devices are not
        ' probed at all.
        If outputResults.Count = outputs.Count AndAlso inputResults.Count = inputs.Count Then
            Return True
        End If


        ' The wave passes add to the same dictionaries and result lists, so pairs already met by
        ' ASIO still count. Each pass stops as soon as its own side is complete.
        Dim wavein As StreamCoders.Wave.WaveInput = New StreamCoders.Wave.WaveInput()
        Try
            Dim channels As List(Of StreamCoders.Devices.AudioDeviceInfo) = wavein.Devices
            If channels IsNot Nothing Then
                For Each channel In channels
                    Try

                        If channel.Index <> UInteger.MaxValue Then ' Skips default directsoundin device
                            Dim chInfo As New AudioControl.WaveInDeviceInfo()
                            chInfo.Details = channel.Name
                            If channel.Channels > 32 Then
                                chInfo.Channels = 2
                            Else
                                chInfo.Channels = channel.Channels
                            End If

                            chInfo.InputTypes = AudioControl.WaveInDeviceInfo.InputType.Wave
                            Dim supportsFormat As Boolean
                            Using wi As New StreamCoders.Wave.WaveInput()
                                wi.Channels = 1
                                If wi.Init() Then
                                    supportsFormat = wi.OpenDevice(channel.Name)
                                Else
                                    supportsFormat = False
                                End If
                                wi.CloseDevice()
                            End Using

                            If supportsFormat Then
                                If (channel.Formats And StreamCoders.Devices.AudioFormatFlags.S16_48kHz) <> StreamCoders.Devices.AudioFormatFlags.S16_48kHz Then
                                    Log.General.WriteWarning("Input '{0}'. {1} channels. Formats:{2}, Supports:{3} (48k 16 bit audio not supported)", channel.Name, channel.Channels, channel.Formats, channel.Supports)
                                End If
                                Log.General.WriteVerbose("Input '{0}'. {1} channels. Formats:{2}, Supports:{3}", channel.Name, channel.Channels, channel.Formats, channel.Supports)

                                Dim devicename As String = channel.Name
                                If asio_in_channels.ContainsKey(devicename) Then
                                    Dim test As Integer = 2
                                    While asio_in_channels.ContainsKey(String.Format("{0} ({1})", devicename, test))
                                        test += 1
                                    End While
                                    chInfo.Details = chInfo.Details & " (" & test & ")"
                                    devicename = String.Format("{0} ({1})", devicename, test)
                                    asio_in_channels.Add(devicename, chInfo)
                                Else
                                    asio_in_channels.Add(devicename, chInfo)
                                End If

                                For Each devnameChannelcount As KeyValuePair(Of String, Integer) In inputs
                                    If devnameChannelcount.Key = devicename AndAlso chInfo.Channels > devnameChannelcount.Value Then
                                        inputResults.Add(devnameChannelcount)
                                        Exit For
                                    End If
                                Next
                                ' This Exit For leaves the device loop, because the inner loop
                                ' over pairs has already finished.
                                If inputResults.Count = inputs.Count Then
                                    Exit For
                                End If

                            Else
                                Log.General.WriteWarning("Ignoring WAVE Input '{0}'. {1} channels. - unable to open", channel.Name, channel.Channels)
                            End If
                        End If

                    Catch x As Exception
                        Log.General.WriteError("Failed to add Device: '{0}' - {1}", channel.Name, x.ToString)
                    End Try
                Next
            End If
        Finally
            If wavein IsNot Nothing Then
                wavein.Dispose()
            End If
        End Try

        ' The output pass follows the same rules as the input pass above, using the outputs list
        ' and the output dictionary.
        Dim waveout As StreamCoders.Wave.WaveOutput = New StreamCoders.Wave.WaveOutput()
        Try
            Dim channels As List(Of StreamCoders.Devices.AudioDeviceInfo) = waveout.Devices
            If channels IsNot Nothing Then
                For Each channel In channels
                    Try

                        If channel.Index <> UInteger.MaxValue Then ' Skips default directsound device
                            Dim chInfo As New AudioControl.WaveOutDeviceInfo()
                            chInfo.Details = channel.Name

                            If channel.Channels > 32 Then
                                chInfo.Channels = 2
                            Else
                                chInfo.Channels = channel.Channels
                            End If

                            Dim supportsFormat As Boolean
                            Using wi As New StreamCoders.Wave.WaveOutput()
                                wi.Channels = 1
                                If wi.Init() Then
                                    supportsFormat = wi.OpenDevice(channel.Name)
                                Else
                                    supportsFormat = False
                                End If
                                wi.CloseDevice()
                            End Using

                            If supportsFormat Then
                                If (channel.Formats And StreamCoders.Devices.AudioFormatFlags.S16_48kHz) <> StreamCoders.Devices.AudioFormatFlags.S16_48kHz Then
                                    Log.General.WriteVerbose("Output '{0}'. {1} channels. Formats:{2}, Supports:{3} (48k 16 bit audio not supported)", channel.Name, channel.Channels, channel.Formats, channel.Supports)
                                End If
                                Log.General.WriteVerbose("Output '{0}'. {1} channels. Formats:{2}, Supports:{3}", channel.Name, channel.Channels, channel.Formats, channel.Supports)

                                Dim devicename As String = channel.Name
                                If asio_out_channels.ContainsKey(devicename) Then
                                    Dim test As Integer = 2
                                    While asio_out_channels.ContainsKey(String.Format("{0} ({1})", devicename, test))
                                        test += 1
                                    End While
                                    chInfo.Details = chInfo.Details & " (" & test & ")"
                                    devicename = String.Format("{0} ({1})", devicename, test)
                                    asio_out_channels.Add(devicename, chInfo)
                                Else
                                    asio_out_channels.Add(devicename, chInfo)
                                End If

                                For Each devnameChannelcount As KeyValuePair(Of String, Integer) In outputs
                                    If devnameChannelcount.Key = devicename AndAlso chInfo.Channels > devnameChannelcount.Value Then
                                        outputResults.Add(devnameChannelcount)
                                        Exit For
                                    End If
                                Next
                                If outputResults.Count = outputs.Count Then
                                    Exit For
                                End If

                            Else
                                Log.General.WriteWarning("Ignoring WAVE Output '{0}'. {1} channels. - unable to open", channel.Name, channel.Channels)
                            End If
                        End If

                    Catch x As Exception
                        Log.General.WriteError("Failed to add Device: '{0}' - {1}", channel.Name, x.ToString)
                    End Try
                Next
            End If

            waveout.CloseDevice()
        Finally
            If waveout IsNot Nothing Then
                waveout.Dispose()
            End If
        End Try

        ' And on two Booleans evaluates both sides and gives True only when every input pair and
        ' every output pair was met.
        Return inputResults.Count = inputs.Count And outputResults.Count = outputs.Count
    End Function

#End Region

End Class
