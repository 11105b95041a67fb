Imports System.Net
Imports StreamCoders.Wave
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>A call's audio between the stand-in sound card and an RTP peer on loopback.</summary>
Public Class CallAudioTests
    ''' <summary>
    ''' xUnit builds the class again for each test, so every test begins with the log started and
    ''' the microphone silenced.
    ''' </summary>
    Public Sub New()
        ResetAudio()
    End Sub

    ''' <summary>
    ''' Each codec gets its own block of ports, with the device on the port and the peer two above,
    ''' so the cases never share a socket.
    ''' </summary>
    <Theory>
    <InlineData(CodecDefinition.Codecs.G711aLaw, 31000)>
    <InlineData(CodecDefinition.Codecs.G722, 31010)>
    <InlineData(CodecDefinition.Codecs.Opus, 31020)>
    Public Sub CallAudioFlowsBothWaysInTheChosenCodec(ByVal codec As CodecDefinition.Codecs, ByVal port As Integer)
        WaveInput.SetTone(Mic, 1000, 0.3)
        Using device As AudioDeviceMediaSuite = NewDevice("D"c, {codec}), peer As New RtpPeer(port + 2, port, codec)
            peer.Hz = 440
            Dim session As New TestSession(peer.Sdp(), port)
            device.StartAudio(session)
            ' The first half second (warming up) is left out of the measures.
            WaitUntil(Function() peer.Packets.Length >= 25, "packets from the device")
            ' Taking what was played drains the speakers, so the later measure covers only audio
            ' played after the first 25 packets, that is 0.5 s at 20 ms each.
            WaveOutput.TakePlayed(Speakers)
            WaitUntil(Function() peer.Packets.Length >= 50, "packets from the device")
            Assert.All(peer.Packets, Sub(p) Assert.Equal(CInt(peer.Codec.Payload), p.PayloadType))
            ' Heard(25) skips the same warm-up packets, and a share above 0.8 needs the 1000 Hz
            ' tone to dominate the decoded audio.
            Assert.True(ToneShare(peer.Heard(25), 1000, peer.Rate) > 0.8, "the microphone's tone at the far end")
            ' The speakers play at 48000 Hz, whatever the call's codec rate.
            Assert.True(ToneShare(ToSamples(WaveOutput.TakePlayed(Speakers)), 440, 48000) > 0.8, "the far end's tone on the speakers")

            device.StopAudio(session.PhonecallSessionGuid)
            Dim count As Integer = peer.Packets.Length
            Threading.Thread.Sleep(200)
            ' No new packet within 200 ms after StopAudio shows the device stopped sending.
            Assert.Equal(count, peer.Packets.Length)
            ' Binding the call's port throws if the device still holds it, so this checks that
            ' StopAudio released the socket.
            Using New Sockets.UdpClient(port)
            End Using
        End Using
    End Sub

    ''' <summary>Two calls on one device: each hears the studio and the other caller, never itself.</summary>
    <Fact>
    Public Sub TwoCallsOnOneDeviceEachHearTheStudioAndTheOtherCaller()
        WaveInput.SetTone(Mic, 1000, 0.3)
        Dim g711 As CodecDefinition.Codecs = CodecDefinition.Codecs.G711aLaw
        ' Each peer sends to its own call port, and the device mixes the studio microphone with
        ' the other caller's audio for each call.
        Using device As AudioDeviceMediaSuite = NewDevice("D"c, {g711}), first As New RtpPeer(31032, 31030, g711), second As New RtpPeer(31036, 31034, g711)
            first.Hz = 440
            second.Hz = 700
            Dim one As New TestSession(first.Sdp(), 31030), two As New TestSession(second.Sdp(), 31034)
            device.StartAudio(one)
            device.StartAudio(two)
            WaitUntil(Function() first.Packets.Length >= 50 AndAlso second.Packets.Length >= 50, "packets to both calls")
            Dim heardByFirst As Short() = first.Heard(25), heardBySecond As Short() = second.Heard(25)
            ' The thresholds are lower than in the single-call test because each call's energy is
            ' split between the studio's tone and the other caller's.
            Assert.True(ToneShare(heardByFirst, 1000, 8000) > 0.3 AndAlso ToneShare(heardByFirst, 700, 8000) > 0.2, "studio and second caller at the first")
            Assert.True(ToneShare(heardBySecond, 1000, 8000) > 0.3 AndAlso ToneShare(heardBySecond, 440, 8000) > 0.2, "studio and first caller at the second")
            ' A share under 0.02 for a caller's own tone shows that no call is mixed back to
            ' itself.
            Assert.True(ToneShare(heardByFirst, 440, 8000) < 0.02 AndAlso ToneShare(heardBySecond, 700, 8000) < 0.02, "no caller hears itself")
            device.StopAudio(one.PhonecallSessionGuid)
            Dim count As Integer = second.Packets.Length
            ' More than ten further packets after the first call stops show the second call keeps
            ' running on its own.
            WaitUntil(Function() second.Packets.Length > count + 10, "the second call goes on")
            device.StopAudio(two.PhonecallSessionGuid)
        End Using
    End Sub
End Class
