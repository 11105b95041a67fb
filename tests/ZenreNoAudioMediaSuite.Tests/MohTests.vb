Imports System.Net
Imports System.Threading
Imports StreamCoders.Wave
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>Music on hold from a sound-card input to the calls on hold.</summary>
Public Class MohTests
    <Fact>
    Public Sub HoldMusicReachesEachCallUntilItIsRemovedOrEnds()
        WaveInput.SetTone("Line In (USB Audio CODEC) (2)", 1000, 0.5)
        Using control As AudioControlMediaSuite = NewControl(32000), first As New RtpSink(32100), second As New RtpSink(32102)
            Dim moh As AudioMOH = control.CreateAudioMOH("Hold music", New MohParameters With {.WaveIn = "Line In (USB Audio CODEC) (2)"}, G711)
            ' Call A offers PCMU (0) and call B offers PCMA (8), so both encodings are exercised.
            ' Samples decodes each packet by its payload type.
            Dim callA As New JobCall(New IPEndPoint(IPAddress.Loopback, control.RtpPorts.GetPort("A")), FarEndSdp(32100, 0))
            Dim callB As New JobCall(New IPEndPoint(IPAddress.Loopback, control.RtpPorts.GetPort("B")), FarEndSdp(32102, 8))
            moh.AddRecipient(callA)
            moh.AddRecipient(callB)

            WaitUntil(Function() first.Packets.Count >= 25 AndAlso second.Packets.Count >= 25, "hold music at both calls")
            ' 1000 Hz at 8 kHz gives about 2000 crossings a second at each call.
            Assert.InRange(Crossings(first.Samples(), 8000), 1900, 2100)
            Assert.InRange(Crossings(second.Samples(), 8000), 1900, 2100)

            moh.RemoveRecipient(callA.PhonecallSessionGuid)
            Assert.True(first.Quiet())
            ' Clearing the second sink means the wait below counts only packets sent after call A
            ' was removed.
            second.Clear()
            WaitUntil(Function() second.Packets.Count >= 10, "hold music at the call still held")

            ' EndCall raises SessionEnded, and the second sink must then fall quiet as well.
            callB.EndCall()
            Assert.True(second.Quiet())
        End Using
    End Sub
End Class
