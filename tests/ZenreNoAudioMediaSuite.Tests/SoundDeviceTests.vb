Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>The sound-card lists as 005's settings fill them, and the check of chosen channels.</summary>
Public Class SoundDeviceTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so ResetAudio runs before every test.
    ''' </summary>
    Public Sub New()
        ResetAudio()
    End Sub

    <Fact>
    Public Sub ListsNumberRepeatedNamesAndCheckChannels()
        Dim inputs = Helper.GetWaveInDeviceChannels()
        ' The repeated microphone name is keyed with " (2)" added, after the first entry.
        Assert.Equal({Mic, Mic & " (2)"}, inputs.Keys.ToArray())
        Assert.Equal(Mic & " (2)", inputs(Mic & " (2)").Details)
        Assert.Equal(2, inputs(Mic & " (2)").Channels)
        Dim outputs = Helper.GetWaveOutDeviceChannels()
        Assert.Equal({Speakers, "Headphones (USB Audio CODEC)"}, outputs.Keys.ToArray())

        Dim pair = Function(name As String, channel As Integer) New List(Of KeyValuePair(Of String, Integer)) From {New KeyValuePair(Of String, Integer)(name, channel)}
        Assert.True(Helper.CheckDeviceChannels(Nothing, pair(Mic & " (2)", 1), pair(Speakers, 1)))
        ' Index 2 fails on the two-channel microphone while index 1 passed above, so channel
        ' indexes start at 0.
        Assert.False(Helper.CheckDeviceChannels(Nothing, pair(Mic & " (2)", 2), pair(Speakers, 0)))
        ' No third numbered microphone is listed, so an unknown name fails.
        Assert.False(Helper.CheckDeviceChannels(Nothing, pair(Mic & " (3)", 0), pair(Speakers, 0)))
        ' Names must match a key exactly, so a prefix of the headphone name fails.
        Assert.False(Helper.CheckDeviceChannels(Nothing, pair(Mic, 0), pair("Headphones", 0)))
    End Sub
End Class
