Imports System.Net
Imports System.Threading
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>Livewire multicast feeds: hold music from a channel, and call recording from a hybrid's two channels.</summary>
Public Class LivewireTests
    <Fact>
    Public Sub ChannelFeedIsHoldMusicAtTheCallsRate()
        Dim control As AudioControlMediaSuite = NewControl(32200)
        Using sink As New RtpSink(32300), feed As New LivewireFeed(AudioRecordLWDeviceMediaSuite.GetLivewireIp(7001), 1000, 3000)
            Dim parameters As New MohParameters With {.WaveInChannel = 7001, .JitterPrefetch = 40, .JitterMax = 200, .Buffer = 288000,
                                                      .BufferPrefetch = 60, .BufferMax = 1000, .BufferTruncate = 500}
            Dim moh As AudioMOH = control.CreateAudioLWMOH("Studio hold", parameters, New List(Of CodecDefinition.Codecs) From {CodecDefinition.Codecs.G711uLaw}, IPAddress.Loopback)
            Dim held As New JobCall(New IPEndPoint(IPAddress.Loopback, control.RtpPorts.GetPort("held")), FarEndSdp(32300))
            moh.AddRecipient(held)

            WaitUntil(Function() sink.Packets.Count >= 25, "hold music at the call")
            Thread.Sleep(200)
            Assert.InRange(Crossings(sink.Samples().Skip(800).ToArray(), 8000), 1900, 2100)

            ' Closing the back end ends the hold music.
            control.Dispose()
            Thread.Sleep(100)
            sink.Clear()
            Thread.Sleep(300)
            Assert.Empty(sink.Packets)
        End Using
    End Sub
End Class
