Imports System.Threading
Imports System.Windows.Forms
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>The wave editor dialog (under Xvfb) on a recorded call, with the MediaSuite player.</summary>
Public Class WaveEditTests
    <Fact>
    Public Sub EditsARecordedCallAndExportsIt()
        EnsureLog()
        ' A recorded call: two seconds of raw 16-bit stereo at 48 kHz, the presenter left, the caller right.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "WaveEditTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim recording As String = Path.Combine(folder, Guid.NewGuid().ToString() & ".pcm")
        ' Worked numbers: 96000 * 2 = 192000 shorts, interleaved, so even i is the left channel at
        ' 500 Hz and odd i the right at 1000 Hz; i \ 2 is the frame, giving 96000 frames at 48000
        ' Hz, which is 2 s at a peak of 8000.
        File.WriteAllBytes(recording, Enumerable.Range(0, 96000 * 2).SelectMany(Function(i) BitConverter.GetBytes(CShort(8000 * Math.Sin(2 * Math.PI * If(i Mod 2 = 0, 500, 1000) * (i \ 2) / 48000)))).ToArray())
        Dim exported As String = Path.Combine(folder, "phonecall.wav")

        Dim dialog As DialogWaveEdit = Nothing
        Dim analysed As Integer = 0
        Dim failure As Exception = Nothing
        ' ShowDialog blocks, so the editor runs on its own STA thread with its own message loop,
        ' and the test thread reaches it only through Invoke and BeginInvoke.
        Dim ui As New Thread(Sub()
                                 Try
                                     Dim form As New DialogWaveEdit(recording, 16, 48000, 2, New WaveEditPlayerMediaSuite("Speakers (USB Audio CODEC)", 0, TimeSpan.FromMilliseconds(200), TimeSpan.FromMilliseconds(40), Nothing))
                                     ' Each completed load or edit raises WaveAnalysisDone on the
                                     ' UI thread, so analysed counts finished results; Interlocked
                                     ' keeps that count consistent with the test thread's reads.
                                     AddHandler form.AudioSoundEditor1.WaveAnalysisDone, Sub(s, e) Interlocked.Increment(analysed)
                                     dialog = form
                                     form.ShowDialog()
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' The wait also ends when failure is set, so an exception in the constructor or in
        ' ShowDialog fails at the next assertion instead of timing out.
        WaitUntil(Function() analysed = 1 OrElse failure IsNot Nothing, "the recording loaded", 30)
        Assert.Null(failure)
        Dim editor As AudioSoundEditor.AudioSoundEditor = dialog.AudioSoundEditor1
        Dim tools As ToolStrip = DirectCast(dialog.Controls.Find("ToolStrip1", True)(0), ToolStrip)
        ' A tool is looked up first among the toolbar's own items and then inside each drop-down
        ' button; First throws if no item has that name.
        Dim tool = Function(name As String) If(tools.Items(name), tools.Items.OfType(Of ToolStripDropDownButton)().Select(Function(d) d.DropDownItems(name)).First(Function(i) i IsNot Nothing))
        ' Selects a range as the mouse would (none for Nothing), clicks a tool and waits for the editor to show the result.
        Dim click = Sub(name As String, range As Integer())
                        ' The count is taken before the click, so the wait ends only on the
                        ' analysis this click causes and not on an earlier one.
                        Dim before As Integer = analysed
                        dialog.Invoke(Sub()
                                          If range IsNot Nothing Then editor.DisplayWaveformAnalyzer.SetSelection(True, range(0), range(1))
                                          tool(name).PerformClick()
                                      End Sub)
                        WaitUntil(Function() analysed > before, name)
                    End Sub
        ' GetSoundDuration is called through Invoke because the editor belongs to the UI thread.
        Dim duration = Function() CInt(dialog.Invoke(Function() editor.GetSoundDuration()))
        Assert.Equal(2000, duration())

        ' Selections use the same milliseconds as the duration: 2000 minus the 500 cut here and
        ' the 250 cut next leaves 1250, and undoing the last cut restores 1500.
        click("ToolStripButtonCut", {500, 1000})
        click("ToolStripButtonCut", {0, 250})
        Assert.Equal(1250, duration())
        click("ToolStripButtonUndo", Nothing)
        Assert.Equal(1500, duration())
        ' Normalize raises the peak from the recording's 8000 to near full scale, which the last
        ' assertion checks on the export.
        click("ToolStripMenuItemNormalize", Nothing)

        ' Save: the user names the file in the save dialog (stereo, the first type) and presses Save.
        dialog.BeginInvoke(Sub() tool("ToolStripButtonSave").PerformClick())
        Dim saveAs As Form = Nothing
        WaitUntil(Function() dialog.Invoke(Function()
                                               saveAs = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Save As" AndAlso f.Visible)
                                               Return saveAs IsNot Nothing
                                           End Function), "the save dialog")
        dialog.Invoke(Sub()
                          ' The file-name box already holds phonecall.wav, which identifies it;
                          ' its text is replaced with the full export path.
                          saveAs.Controls.OfType(Of ComboBox)().First(Function(c) c.Text = "phonecall.wav").Text = exported
                          saveAs.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
                      End Sub)
        ' The export is taken as finished once the editor is the only visible form left.
        WaitUntil(Function() dialog.Invoke(Function() Not Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Visible AndAlso f IsNot dialog)), "the export finished")
        dialog.Invoke(Sub() tool("ToolStripButtonClose").PerformClick())
        Assert.True(ui.Join(5000), "the editor closed")

        Using wave As New NAudio.Wave.WaveFileReader(exported)
            Assert.Equal({48000, 16, 2}, {wave.WaveFormat.SampleRate, wave.WaveFormat.BitsPerSample, wave.WaveFormat.Channels})
            ' 1.5 s at 48000 Hz is 72000, and SampleCount counts frames, so the stereo export
            ' keeps exactly the edited length.
            Assert.Equal(48000 * 3 \ 2, CInt(wave.SampleCount))
            Dim frames(CInt(wave.Length) - 1) As Byte
            wave.Read(frames, 0, frames.Length)
            ' A peak between 32700 and 32767, far above the recorded 8000, shows the normalize
            ' reached the exported file.
            Assert.InRange(Enumerable.Range(0, frames.Length \ 2).Max(Function(i) Math.Abs(CInt(BitConverter.ToInt16(frames, 2 * i)))), 32700, 32767)
        End Using
    End Sub
End Class
