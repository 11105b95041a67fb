Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports StreamCoders.Wave
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>The sound-card checks, the codecs offered for dialling and the diagnostics dialog (under Xvfb).</summary>
Public Class DiagnosticsTests
    ''' <summary>Device names and channels (zero-based) as the checks take them.</summary>
    Private Shared Function Channels(ByVal ParamArray pairs As Object()) As List(Of KeyValuePair(Of String, Integer))
        ' Pairs alternate name and channel, so ("A", 1, "B", 0) gives A at 1 and B at 0; integer
        ' division drops a trailing odd element.
        Return Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) New KeyValuePair(Of String, Integer)(CStr(pairs(2 * i)), CInt(pairs(2 * i + 1)))).ToList()
    End Function

    <Fact>
    Public Sub ChecksFindTheChosenChannelsAndCodecsSuitTheLine()
        Using control As AudioControlMediaSuite = NewControl(32000)
            Dim progress As New List(Of String)
            ' The first list holds inputs and the second outputs, and each check reports its
            ' progress lines through the callback.
            Assert.True(control.CheckDeviceChannels(channels("Line In (USB Audio CODEC) (2)", 1), channels("Headphones (USB Audio CODEC)", 0, "Speakers (USB Audio CODEC)", 1), AddressOf progress.Add))
            Assert.Contains("Found Headphones (USB Audio CODEC)", progress)
            ' A third channel of a stereo input, and a device that is not there.
            Assert.False(control.CheckDeviceChannels(channels("Line In (USB Audio CODEC)", 2), channels(), AddressOf progress.Add))
            Assert.False(control.CheckDeviceChannels(channels(), channels("Monitors (HDMI)", 0), AddressOf progress.Add))

            ' With (True, True) only u-law is offered; with (False, True) eight codecs come back
            ' in this fixed order.
            Assert.Equal({"Normal (G711 u-law)"}, control.GetDialableCodecs(True, True).Select(Function(c) c.Key))
            Dim hd As List(Of KeyValuePair(Of String, CodecDefinition)) = control.GetDialableCodecs(False, True)
            Assert.Equal({"Normal (G711 u-law)", "G722", "SPEEX NB", "SPEEX WB", "G726 32k", "G729a", "MP1 L2 48k 64kbps", "MP1 L2 48k 128kbps"}, hd.Select(Function(c) c.Key))
            ' The keys are display names, so this checks that the G722 entry carries the G722
            ' codec.
            Assert.Equal(CodecDefinition.Codecs.G722, hd(1).Value.Codec)
        End Using
    End Sub

    <Fact>
    Public Sub DialogMetersTheInputAndPlaysTheToneOnTheOutput()
        DemoFileBesideProgram()
        Dim device As New DeviceParameters With {.WaveIn = "Line In (USB Audio CODEC)", .WaveOut = "Headphones (USB Audio CODEC)"}
        Dim moh As New MohParameters With {.WaveIn = "Line In (USB Audio CODEC) (2)"}
        WaveInput.SetTone(device.WaveIn, 1000, 0.5)
        Using control As AudioControlMediaSuite = NewControl(32000)
            ' ShowDiagnostics blocks until the dialog closes, so it runs on its own STA thread,
            ' and both lambdas return the same parameters for any key.
            Dim ui As New Thread(Sub() control.ShowDiagnostics(Nothing, Nothing, 1, 1, Function(key) device, Function(key) moh))
            ui.SetApartmentState(ApartmentState.STA)
            ui.Start()
            Dim dialog As Form = Nothing
            ' Invoke needs a window handle, so the wait requires a created, visible handle and not
            ' just an open form.
            WaitUntil(Function()
                          dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "DialogAudioDiagnostics")
                          Return dialog IsNot Nothing AndAlso dialog.IsHandleCreated AndAlso dialog.Visible
                      End Function, "the diagnostics dialog", 30)
            Dim tests As ComboBox = DirectCast(dialog.Controls.Find("ComboBoxTest", True)(0), ComboBox)
            Dim meter As Control = dialog.Controls.Find("PanelInputLevel", True)(0)
            ' Items are chosen by their text on the UI thread, and First throws if no item
            ' matches.
            Dim choose = Sub(test As String) dialog.Invoke(Sub() tests.SelectedItem = tests.Items.Cast(Of Object)().First(Function(i) i.ToString() = test))
            ' The lit share of the meter's height (its bar is drawn up from the bottom).
            Dim lit = Function() CDbl(dialog.Invoke(Function()
                                                       Using picture As New Bitmap(meter.Width, meter.Height)
                                                           meter.DrawToBitmap(picture, New Rectangle(0, 0, meter.Width, meter.Height))
                                                           ' Only the middle column is sampled: for example, 80
                                                           ' non-black rows out of 100 gives 0.8.
                                                           Return Enumerable.Range(0, meter.Height).Count(Function(y) picture.GetPixel(meter.Width \ 2, y).ToArgb() <> Color.Black.ToArgb()) / meter.Height
                                                       End Using
                                                   End Function))

            choose("Device 1 input")
            WaitUntil(Function() lit() > 0.8, "the meter up with a loud input")
            ' Setting the level to 0 silences the input, so the meter must fall until no row is
            ' lit.
            WaveInput.SetTone(device.WaveIn, 1000, 0)
            WaitUntil(Function() lit() = 0, "the meter down with a silent input")

            ' The played buffer is drained and its byte count noted before the output test starts,
            ' so only the test tone is counted.
            WaveOutput.TakePlayed(device.WaveOut)
            Dim before As Long = WaveOutput.PlayedBytes(device.WaveOut)
            choose("Device 1 output")
            ' 96000 bytes is 48000 16-bit samples, one second at the 48000 rate used for the count
            ' below.
            WaitUntil(Function() WaveOutput.PlayedBytes(device.WaveOut) > before + 96000, "the tone played")
            Dim played As Byte() = WaveOutput.TakePlayed(device.WaveOut)
            Dim samples As Short() = Enumerable.Range(0, played.Length \ 2).Select(Function(i) BitConverter.ToInt16(played, 2 * i)).ToArray()
            ' Skipping 4800 samples (0.1 s) and taking 24000 (0.5 s) measures a steady part of the
            ' tone, and the count must fall between 860 and 900.
            Assert.InRange(Crossings(samples.Skip(4800).Take(24000).ToArray(), 48000), 860, 900)

            dialog.Invoke(Sub() DirectCast(dialog.Controls.Find("OK_Button", True)(0), Button).PerformClick())
            ' The UI thread ends only after ShowDiagnostics returns, so a join within 5000 ms
            ' shows that OK closed the dialog.
            Assert.True(ui.Join(5000), "the dialog closed")
        End Using
    End Sub
End Class
