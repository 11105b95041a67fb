Imports System.Net
Imports System.Threading
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>A file played into a call's RTP.</summary>
Public Class FileStreamTests
    <Fact>
    Public Sub FilePlaysIntoTheCallOnceOrOnLoop()
        ' The one-second 440 Hz sound that ships beside the program.
        Dim file As String = DemoFileBesideProgram()
        Using control As AudioControlMediaSuite = NewControl(32500), sink As New RtpSink(32600)
            Dim announcement As AudioStreamfile = control.CreateAudioFileStream("Announcement", G711)
            ' The call's local port comes from the control's pool, and the far-end SDP points at
            ' the sink on 32600 with payload 0 (PCMU).
            Dim onAir As New JobCall(New IPEndPoint(IPAddress.Loopback, control.RtpPorts.GetPort("file")), FarEndSdp(32600))

            announcement.StartAudio(file, False, onAir)
            WaitUntil(Function() sink.Packets.Count >= 40, "the file's audio")
            Thread.Sleep(600)
            Dim once As Integer = sink.Packets.Count
            ' A one-second file at 20 ms a packet gives about 50 packets, and 45 to 52 leaves
            ' slack either way.
            Assert.InRange(once, 45, 52)
            ' The check skips 800 samples (100 ms at 8 kHz) and takes 0.6 s. A 440 Hz tone crosses
            ' zero about 880 times a second.
            Assert.InRange(Crossings(sink.Samples().Skip(800).Take(4800).ToArray(), 8000), 850, 910)

            sink.Clear()
            announcement.StartAudio(file, True, onAir)
            ' With looping on, 75 packets is 1.5 s, which is more than one playing of the
            ' one-second file.
            WaitUntil(Function() sink.Packets.Count >= 75, "the file played again")
            announcement.StopAudio()
            Assert.True(sink.Quiet())
        End Using
    End Sub
End Class
