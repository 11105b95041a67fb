Imports System.Net
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>The SDP offer with its codec fallbacks and direction, and the choice of codec from the far end's SDP.</summary>
Public Class SdpTests
    ''' <summary>
    ''' This is the codec offered in the tests below; the offer's rtpmap line shows it as
    ''' opus/8000/2.
    ''' </summary>
    Private Shared ReadOnly Opus As New CodecDefinition(CodecDefinition.Codecs.Opus, RTPAVPProfile.Opus, 8000, 16000, 1)
    Private Shared ReadOnly Endpoint As New IPEndPoint(IPAddress.Loopback, 31040)

    Public Sub New()
        ResetAudio()
    End Sub

    ''' <summary>
    ''' The payload numbers of the codecs read from an SDP are joined by spaces in the order
    ''' returned, e.g. "8 107 9 0".
    ''' </summary>
    Private Shared Function Payloads(ByVal sdp As String) As String
        Return String.Join(" ", Helper.GetCodecDefinitions(sdp).Select(Function(c) CInt(c.Payload)))
    End Function

    <Fact>
    Public Sub OfferCarriesFallbacksDirectionAndEndpoint()
        Dim offer As String = Helper.GetSDPBody(Endpoint, CodecDefinition.SessionDirection.recvonly, Opus)
        ' Opus alone is offered as 107, followed by the fallbacks 9 (G.722), 8 (PCMA) and 0
        ' (PCMU).
        Assert.Contains("m=audio 31040 RTP/AVP 107 9 8 0" & vbCrLf, offer)
        Assert.Contains("a=rtpmap:107 opus/8000/2" & vbCrLf, offer)
        Assert.Contains("a=recvonly" & vbCrLf, offer)
        ' The endpoint read back from the c= address and the m= port must equal the one the offer
        ' was built from.
        Assert.Equal(Endpoint, Helper.GetRemoteEndPoint(offer))

        ' Choosing a codec from this offer carries the codec, payload, rate, direction and
        ' endpoint back unchanged.
        Dim chosen As CodecDefinition = Helper.GetBestFitCodecDefinition(offer, New List(Of CodecDefinition.Codecs) From {CodecDefinition.Codecs.Opus})
        Assert.Equal(CodecDefinition.Codecs.Opus, chosen.Codec)
        Assert.Equal(RTPAVPProfile.Opus, chosen.Payload)
        Assert.Equal(8000UI, chosen.SampleRate)
        Assert.Equal(CodecDefinition.SessionDirection.recvonly, chosen.Direction)
        Assert.Equal(Endpoint, chosen.ConnectionEndpoint)
    End Sub

    ''' <summary>The caller's codecs keep their order; then G.722 if Opus came without it, A-law and u-law, each once.</summary>
    <Fact>
    Public Sub FallbacksFollowTheOfferedCodecsOnce()
        Dim direction As CodecDefinition.SessionDirection = CodecDefinition.SessionDirection.sendrecv
        ' With PCMA then Opus offered, both keep their order. G.722 is added because Opus came
        ' without it, then u-law; A-law is not repeated.
        Assert.Equal("8 107 9 0", Payloads(Helper.GetSDPBody(Endpoint, direction, CodecDefinition.CreateG711aCodec(RTPAVPProfile.PCMA), Opus)))
        ' With PCMU then G.722 offered, G.722 is already there, so only A-law is added; u-law is
        ' not repeated.
        Assert.Equal("0 9 8", Payloads(Helper.GetSDPBody(Endpoint, direction, CodecDefinition.CreateG711uCodec(RTPAVPProfile.PCMU), CodecDefinition.CreateG722Codec(RTPAVPProfile.G722))))
    End Sub

    ''' <summary>Opus wins wherever it stands on the m= line, then G.722, then the first G.711; static payloads without rtpmap count too.</summary>
    <Fact>
    Public Sub BestFitPrefersOpusThenG722ThenG711()
        ' This call adds no fallbacks, so the m= line lists exactly these four codecs, with u-law
        ' first.
        Dim g711First As String = Helper.GetSDPBodyNoCodecFallback(Endpoint, CodecDefinition.SessionDirection.sendrecv, CodecDefinition.CreateG711uCodec(RTPAVPProfile.PCMU),
                                                                   CodecDefinition.CreateG711aCodec(RTPAVPProfile.PCMA), CodecDefinition.CreateG722Codec(RTPAVPProfile.G722), Opus)
        Dim all As New List(Of CodecDefinition.Codecs) From {CodecDefinition.Codecs.Opus, CodecDefinition.Codecs.G722, CodecDefinition.Codecs.G711aLaw, CodecDefinition.Codecs.G711uLaw}
        ' Opus is chosen even though it stands last on the m= line.
        Assert.Equal(CodecDefinition.Codecs.Opus, Helper.GetBestFitCodecDefinition(g711First, all).Codec)
        all.Remove(CodecDefinition.Codecs.Opus)
        Assert.Equal(CodecDefinition.Codecs.G722, Helper.GetBestFitCodecDefinition(g711First, all).Codec)
        all.Remove(CodecDefinition.Codecs.G722)
        ' With only the G.711 codecs allowed, u-law wins because it comes before A-law on the m=
        ' line.
        Assert.Equal(CodecDefinition.Codecs.G711uLaw, Helper.GetBestFitCodecDefinition(g711First, all).Codec)

        ' This SDP has no rtpmap lines, so the payloads 0, 8 and 9 must be recognised as static.
        Dim staticOnly As String = "v=0" & vbCrLf & "o=- 1 1 IN IP4 127.0.0.1" & vbCrLf & "s=-" & vbCrLf & "c=IN IP4 127.0.0.1" & vbCrLf & "t=0 0" & vbCrLf &
                                   "m=audio 31040 RTP/AVP 0 8 9" & vbCrLf & "a=sendonly" & vbCrLf
        Dim chosen As CodecDefinition = Helper.GetBestFitCodecDefinition(staticOnly, New List(Of CodecDefinition.Codecs) From {CodecDefinition.Codecs.G711aLaw, CodecDefinition.Codecs.G722})
        ' G.722 (payload 9) beats A-law even though 8 stands earlier on the m= line.
        Assert.Equal(RTPAVPProfile.G722, chosen.Payload)
        ' The direction comes from a=sendonly, and the endpoint from the c= address and the m=
        ' port 31040.
        Assert.Equal(CodecDefinition.SessionDirection.sendonly, chosen.Direction)
        Assert.Equal(Endpoint, chosen.ConnectionEndpoint)
    End Sub
End Class
