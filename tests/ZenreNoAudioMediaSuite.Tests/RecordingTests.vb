Imports StreamCoders.Wave
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>A call recorded, automatically ("A") or from a manual start, as 48 kHz 16-bit stereo PCM.</summary>
Public Class RecordingTests
    Public Sub New()
        ResetAudio()
    End Sub

    ''' <summary>
    ''' Studio on the left, caller on the right, one 20 ms piece (3840 bytes) for every packet sent to
    ''' the caller while recording, the last ones included.
    ''' </summary>
    <Theory>
    <InlineData("A"c, 31050)>
    <InlineData("M"c, 31060)>
    Public Sub CallIsRecordedInTheRecordingFolder(ByVal control As Char, ByVal port As Integer)
        ' The studio hears 1000 Hz and the peer sends 440 Hz (set below), so each side of the
        ' recording can be told apart by its tone.
        WaveInput.SetTone(Mic, 1000, 0.3)
        Dim folder As String = NewFolder()
        Dim g711 As CodecDefinition.Codecs = CodecDefinition.Codecs.G711aLaw
        Using device As AudioDeviceMediaSuite = NewDevice(control, {g711}, folder), peer As New RtpPeer(port + 2, port, g711)
            peer.Hz = 440
            Dim available As RecordingAvailableEventArgs = Nothing
            AddHandler device.RecordingAvailable, Sub(s, e) available = e
            Dim session As New TestSession(peer.Sdp(), port)
            device.StartAudio(session)
            Dim unrecorded As Integer = 0
            ' In manual mode, ten packets go out before recording starts and are counted as
            ' unrecorded, so they are left out of the expected length.
            If control = "M"c Then
                WaitUntil(Function() peer.Packets.Length >= 10, "packets before recording")
                unrecorded = peer.Packets.Length
                device.StartRecordingManual()
            End If
            WaitUntil(Function() peer.Packets.Length >= unrecorded + 50, "packets from the device")
            device.StopAudio(session.PhonecallSessionGuid)
            Threading.Thread.Sleep(100)

            Assert.NotNull(available)
            Assert.Equal({48000, 2, 16}, {available.SampleRate, available.Channels, available.BitRate})
            Assert.Equal(session.PhonecallRecordGuid, available.TouchedCalls(session.PhonecallSessionGuid))
            Dim pcm As Byte() = File.ReadAllBytes(Path.Combine(folder, available.RecordingGuid.ToString() & ".pcm"))
            ' 3840 bytes is 20 ms at 48 kHz: 960 frames × 2 channels × 2 bytes.
            Dim recorded As Integer = pcm.Length \ 3840
            Assert.Equal(0, pcm.Length Mod 3840)
            Dim sent As Integer = peer.Packets.Length - unrecorded
            ' Recording may end one piece after the last packet counted, and a manual start may
            ' miss one packet.
            Assert.InRange(recorded, sent - If(control = "M"c, 1, 0), sent + 1)

            ' The first ten pieces (200 ms) are skipped before the channels are split.
            Dim channels As Pan.StereoChannels = Pan.SplitJointStereo(16, pcm.Skip(3840 * 10).ToArray())
            Dim studio As Short() = ToSamples(channels.Left), caller As Short() = ToSamples(channels.Right)
            ' Over 80 % of the left side must be at 1000 Hz with under 2 % at 440 Hz; the right
            ' side is checked the other way round.
            Assert.True(ToneShare(studio, 1000, 48000) > 0.8 AndAlso ToneShare(studio, 440, 48000) < 0.02, "the studio on the left")
            Assert.True(ToneShare(caller, 440, 48000) > 0.8 AndAlso ToneShare(caller, 1000, 48000) < 0.02, "the caller on the right")
        End Using
    End Sub
End Class
