Imports StreamCoders.Signals
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>DTMF digits sent into a call are heard, and detected, at the far end.</summary>
Public Class DtmfTests
    ''' <summary>
    ''' xUnit builds a fresh instance for each test, so ResetAudio runs before every test in this
    ''' class.
    ''' </summary>
    Public Sub New()
        ResetAudio()
    End Sub

    <Fact>
    Public Sub DigitsSentIntoACallAreDetectedAtTheFarEnd()
        Dim g711 As CodecDefinition.Codecs = CodecDefinition.Codecs.G711aLaw
        Using device As AudioDeviceMediaSuite = NewDevice("D"c, {g711}), peer As New RtpPeer(31072, 31070, g711)
            Dim session As New TestSession(peer.Sdp(), 31070)
            device.StartAudio(session)
            ' Five packets from the device show that the call's RTP is flowing before any digit is
            ' sent.
            WaitUntil(Function() peer.Packets.Length >= 5, "packets from the device")
            ' RFC 4733 event numbers: 1, 5 and 11 for '#'; 100 ms each, 10 dB below full scale.
            For Each digit As SByte In {1, 5, 11}
                device.SendDTMF(digit, 100, 10)
                ' Sleeping 150 ms after each 100 ms digit leaves a 50 ms gap, so the three tones
                ' reach the detector as separate digits.
                Threading.Thread.Sleep(150)
            Next
            Dim count As Integer = peer.Packets.Length
            ' Ten more packets after the last digit give its tone time to reach the peer before
            ' the call is stopped.
            WaitUntil(Function() peer.Packets.Length >= count + 10, "packets after the digits")
            device.StopAudio(session.PhonecallSessionGuid)

            Dim pcm As Short() = peer.Heard(0)
            Dim bytes(pcm.Length * 2 - 1) As Byte
            ' Detect takes bytes, so the 16-bit samples are copied as raw bytes in machine byte
            ' order, two bytes per sample.
            Buffer.BlockCopy(pcm, 0, bytes, 0, bytes.Length)
            Using detector As New DTMFDetector()
                Assert.True(detector.Init())
                Assert.Equal("15#", detector.Detect(bytes))
            End Using
        End Using
    End Sub
End Class
