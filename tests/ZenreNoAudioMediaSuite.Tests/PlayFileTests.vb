Imports StreamCoders.Wave
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>A WAV file played to a sound-card output (a ringing tone, an output test).</summary>
Public Class PlayFileTests
    Private Const Headphones As String = "Headphones (USB Audio CODEC)"

    Public Sub New()
        ResetAudio()
    End Sub

    ''' <summary>A 16-bit mono WAV file of a 500 Hz tone: 0.3 s at 16 kHz, fifteen 20 ms pieces (its header says stereo for 2 channels).</summary>
    Private Shared Function ToneFile(Optional ByVal channels As Integer = 1) As String
        Dim file As String = Path.Combine(NewFolder(), "ring.wav")
        Using writer As New BinaryWriter(New FileStream(file, FileMode.Create))
            writer.Write("RIFF".ToCharArray())
            writer.Write(36 + 9600)
            writer.Write("WAVEfmt ".ToCharArray())
            ' PCM, mono, 16000 Hz, 32000 bytes/s, 2-byte blocks of 16 bits; then the data chunk.
            For Each value As Integer In {16, 1 + (channels << 16), 16000, 32000 * channels, 2 * channels + (16 << 16)}
                writer.Write(value)
            Next
            writer.Write("data".ToCharArray())
            writer.Write(9600)
            For n As Integer = 0 To 4799
                writer.Write(CShort(Math.Round(8000 * Math.Sin(2 * Math.PI * 500 * n / 16000))))
            Next
        End Using
        Return file
    End Function

    <Fact>
    Public Sub FilePlaysToItsEndAndPlaysAgain()
        Dim file As String = ToneFile()
        Using player As New AudioPlayFileMediaSuite(Headphones, 0, TimeSpan.FromMilliseconds(100), TimeSpan.FromMilliseconds(20), Nothing)
            WaveOutput.TakePlayed(Headphones)
            Dim before As Long = WaveOutput.PlayedBytes(Headphones)
            ' 0.3 s played at 48 kHz, 16-bit mono.
            player.StartAudio(file, False)
            WaitUntil(Function() WaveOutput.PlayedBytes(Headphones) - before >= 28800, "the file played")
            Dim played As Short() = ToSamples(WaveOutput.TakePlayed(Headphones))
            Assert.True(ToneShare(played.Skip(2400).ToArray(), 500, 48000) > 0.9, "the file's tone")
            ' It ends by itself, and a later start plays it once more from its beginning.
            WaitUntil(Function()
                          player.StartAudio(file, False)
                          Return WaveOutput.PlayedBytes(Headphones) - before > 28800
                      End Function, "started again")
            WaitUntil(Function() WaveOutput.PlayedBytes(Headphones) - before >= 57600, "played again")
            Threading.Thread.Sleep(200)
            Assert.Equal(57600L, WaveOutput.PlayedBytes(Headphones) - before)
            ' A file it cannot play (stereo) is let go, so the next start plays.
            player.StartAudio(ToneFile(2), False)
            player.StartAudio(file, False)
            WaitUntil(Function() WaveOutput.PlayedBytes(Headphones) - before >= 86400, "played after a stereo file")
        End Using
    End Sub
End Class
