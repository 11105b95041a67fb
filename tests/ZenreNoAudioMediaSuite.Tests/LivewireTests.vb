Imports System.Net
Imports System.Threading
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>Livewire multicast feeds: hold music from a channel, and call recording from a hybrid's two channels.</summary>
Public Class LivewireTests
    <Fact>
    Public Sub ChannelFeedIsHoldMusicAtTheCallsRate()
        ' The control is not in the Using block because it is disposed by hand below, which lets
        ' the test check that disposing it stops the hold music.
        Dim control As AudioControlMediaSuite = NewControl(32200)
        ' The feed puts 1000 Hz on the left and 3000 Hz on the right of channel 7001's multicast
        ' group.
        Using sink As New RtpSink(32300), feed As New LivewireFeed(AudioRecordLWDeviceMediaSuite.GetLivewireIp(7001), 1000, 3000)
            Dim parameters As New MohParameters With {.WaveInChannel = 7001, .JitterPrefetch = 40, .JitterMax = 200, .Buffer = 288000,
                                                      .BufferPrefetch = 60, .BufferMax = 1000, .BufferTruncate = 500}
            Dim moh As AudioMOH = control.CreateAudioLWMOH("Studio hold", parameters, G711, IPAddress.Loopback)
            Dim held As New JobCall(New IPEndPoint(IPAddress.Loopback, control.RtpPorts.GetPort("held")), FarEndSdp(32300))
            moh.AddRecipient(held)

            WaitUntil(Function() sink.Packets.Count >= 25, "hold music at the call")
            Thread.Sleep(200)
            ' The check skips the first 100 ms and expects about 2000 crossings a second, which is
            ' 1000 Hz. Equal 1000 Hz and 3000 Hz tones mixed would cross zero about 4000 times,
            ' and the right tone alone about 6000.
            Assert.InRange(Crossings(sink.Samples().Skip(800).ToArray(), 8000), 1900, 2100)

            ' Closing the back end ends the hold music.
            control.Dispose()
            Assert.True(sink.Quiet())
        End Using
    End Sub

    <Fact>
    Public Sub HybridChannelsRecordToOneStereoFile()
        ' This variant runs on channels 7101/7102 and records without a manual start.
        RecordsStudioLeftAndCallerRight(Function(control, parameters, folder) control.CreateLWRecordDevice("A"c, "1", parameters, folder), 7101, False)
    End Sub

    <Fact>
    Public Sub HybridChannelsRecordToOneStereoFileThroughOneSocketEach()
        ' This variant runs on channels 7201/7202 with a manual start, so StartRecordingManual is
        ' called after StartAudio.
        RecordsStudioLeftAndCallerRight(Function(control, parameters, folder) control.CreateLWRecordDevice2("M"c, "2", parameters, folder, IPAddress.Loopback), 7201, True)
    End Sub

    ''' <summary>A call on a hybrid's two channels for a while, then the recording that its end reports.</summary>
    Private Shared Sub RecordsStudioLeftAndCallerRight(ByVal create As Func(Of AudioControlMediaSuite, DeviceParameters, String, AudioRecordLWDevice), ByVal studio As Integer, ByVal manual As Boolean)
        ' A fresh folder for each run keeps one run's .pcm files from being mistaken for
        ' another's.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "LivewireTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The studio channel carries 500 Hz and the caller channel (studio + 1) carries 2000 Hz,
        ' both on left and right, so each recorded side shows which channel it came from.
        Using control As AudioControlMediaSuite = NewControl(32400),
              studioFeed As New LivewireFeed(AudioRecordLWDeviceMediaSuite.GetLivewireIp(studio), 500, 500),
              callerFeed As New LivewireFeed(AudioRecordLWDeviceMediaSuite.GetLivewireIp(studio + 1), 2000, 2000)
            Dim recorded As RecordingAvailableEventArgs = Nothing
            Dim device As AudioRecordLWDevice = create(control, New DeviceParameters With {.WaveIn = "LIVEWIRE", .WaveInChannel = studio, .WaveOutChannel = studio + 1}, folder)
            AddHandler device.RecordingAvailable, Sub(s, e) recorded = e
            Dim onAir As New JobCall(New IPEndPoint(IPAddress.Loopback, 32498), FarEndSdp(32498))
            device.StartAudio(onAir)
            If manual Then device.StartRecordingManual()
            ' 1.5 s of call: after 0.3 s is skipped below, about 1.2 s remains, inside the
            ' asserted range of 0.3 to 1.3 s.
            Thread.Sleep(1500)
            device.StopAudio(onAir.PhonecallSessionGuid)

            Assert.NotNull(recorded)
            ' TouchedCalls maps the call's session guid to the record guid that JobCall copies
            ' from it.
            Assert.Equal(onAir.PhonecallRecordGuid, recorded.TouchedCalls(onAir.PhonecallSessionGuid))
            Assert.Equal({24, 48000, 2}, {recorded.BitRate, recorded.SampleRate, recorded.Channels})
            ' 24-bit little-endian frames: studio left, caller right (after the start, which may be silent).
            Dim data As Byte() = File.ReadAllBytes(Path.Combine(folder, recorded.RecordingGuid.ToString() & ".pcm")).Skip(6 * 14400).ToArray()
            Assert.InRange(data.Length / 6 / 48000, 0.3, 1.3)
            ' The tone of each channel in most 100 ms blocks (a late block may be lost to a busy machine).
            Dim tone = Function(c As Integer) Enumerable.Range(0, data.Length \ 28800).Select(Function(b) Crossings(Enumerable.Range(b * 4800, 4800).Select(Function(f) CShort(data(f * 6 + c * 3 + 2) * 256 + data(f * 6 + c * 3 + 1) - If(data(f * 6 + c * 3 + 2) > 127, 65536, 0))).ToArray(), 48000)).OrderBy(Function(x) x).ElementAt(data.Length \ 57600)
            ' tone(c) splits the data into 100 ms blocks of 4800 frames (28800 bytes). It reads
            ' the top two bytes of each 24-bit little-endian sample as a signed 16-bit value,
            ' counts crossings per block, and takes the middle of the sorted block values (the
            ' index is blocks \ 2). The 500 Hz studio tone gives about 1000 on the left.
            Assert.InRange(tone(0), 950, 1050)
            ' The 2000 Hz caller tone gives about 4000 crossings on the right.
            Assert.InRange(tone(1), 3900, 4100)
        End Using
    End Sub
End Class
