Imports System.IO.Compression
Imports System.Windows.Forms
Imports VelroTo.Common
Imports VelroTo.Common.Compression
Imports Xunit

''' <summary>WinForms dialogs, run under Xvfb; one class so that they never run at the same time.</summary>
Public Class DialogTests
    ''' <summary>Runs the action on the UI thread once a form of the given name is open.</summary>
    Private Shared Sub WhenShown(ByVal formName As String, ByVal action As Action(Of Form))
        ' A WinForms Timer ticks on the UI thread, so it keeps polling every 100 ms while the
        ' modal dialog's message loop runs.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' Only a visible form with that Name counts, so a form that is
                                   ' created but not yet shown is passed over.
                                   Dim form As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = formName AndAlso f.Visible)
                                   If form IsNot Nothing Then
                                       ' The timer stops before the action runs, so the action
                                       ' runs once even if the dialog is still open at the next
                                       ' tick.
                                       timer.Stop()
                                       action(form)
                                   End If
                               End Sub
        timer.Start()
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' Controls.Find searches nested controls; if there is no match, indexing the empty result
        ' throws, and a control of another type makes DirectCast throw.
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    <Fact>
    Public Sub MessageBoxReturnsTheClickedButtonAndFocusesTheDefault()
        Dim focused As String = Nothing
        ' The handler is set up before Show, because Show blocks until the dialog closes.
        WhenShown("BBMessageBox", Sub(form)
                                      ' The active control is read before any click, giving the
                                      ' button that the default-button setting focused.
                                      focused = form.ActiveControl.Text
                                      form.Controls.Find("Panel1", True)(0).Controls.Cast(Of Button)().First(Function(b) b.Text = "No").PerformClick()
                                  End Sub)

        Dim result As DialogResult = BBMessageBox.Show("Drop line 3?", "Lines", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

        Assert.Equal(DialogResult.No, result)
        ' Button1 of YesNoCancel is Yes, so Yes must have focus even though No was clicked.
        Assert.Equal("Yes", focused)

        ' Without an icon the text and all three buttons still lie inside the dialog.
        Dim inside As Boolean = False
        WhenShown("BBMessageBox", Sub(form)
                                      Dim buttons = form.Controls.Find("Panel1", True)(0).Controls.Cast(Of Button)()
                                      inside = buttons.All(Function(b) b.Left >= 0 AndAlso b.Right <= form.ClientSize.Width) AndAlso
                                          Find(Of Label)(form, "LabelMessage").Right <= form.ClientSize.Width
                                      ' Clicking a button closes the dialog, so the Show call
                                      ' below returns.
                                      buttons.First(Function(b) b.Text = "Abort").PerformClick()
                                  End Sub)
        BBMessageBox.Show("Drop line 3?", "Lines", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
        Assert.True(inside)
    End Sub

    ''' <summary>Fills in the sender and presses Send in the e-mail dialog.</summary>
    Private Shared Sub SendFromDialog()
        WhenShown("DialogEmailLog", Sub(form)
                                        Find(Of TextBox)(form, "TextBoxFrom").Text = "screener@studio.test"
                                        Find(Of Button)(form, "OK_Button").PerformClick()
                                    End Sub)
    End Sub

    ''' <summary>The base64 body of the message's attachment with the given name.</summary>
    Private Shared Function Attachment(ByVal message As String, ByVal name As String) As Byte()
        Dim lines As String() = message.Split({vbCrLf}, StringSplitOptions.None)
        ' The attachment starts at the line naming the file, bare or quoted; its base64 body
        ' begins after the next blank line and runs until a blank line or a boundary line starting
        ' with "--".
        Dim start As Integer = Array.FindIndex(lines, Function(l) l.Contains("name=" & name) OrElse l.Contains("name=""" & name & """"))
        Dim body As Integer = Array.FindIndex(lines, start, Function(l) l.Length = 0) + 1
        Dim data As String = String.Concat(lines.Skip(body).TakeWhile(Function(l) l.Length > 0 AndAlso Not l.StartsWith("--")))
        Return Convert.FromBase64String(data)
    End Function

    <Fact>
    Public Sub EmailDialogSendsEachLogGzipped()
        Dim folder As String = NewFolder()
        File.WriteAllText(Path.Combine(folder, "Screener 2026-12-14.log"), "first day")
        File.WriteAllText(Path.Combine(folder, "Screener 2026-12-15.log"), "second day")
        Using smtp As New SmtpPeer.SmtpPeer(Net.IPAddress.Loopback, 25)
            ' The send action must be armed before ShowEmailDialog, which blocks while the dialog
            ' is open.
            SendFromDialog()
            GZip.ShowEmailDialog(folder, {New DialogEmailLog.fileMask("*.log", DialogEmailLog.fileMaskSelectMode.all)}, "127.0.0.1")

            Dim message As String = Assert.Single(smtp.Messages)
            Assert.Contains("From: screener@studio.test", message)
            Dim gz As Byte() = Attachment(message, "Screener 2026-12-15.log.gz")
            ' The gzip header carries the original name (FNAME flag, name after the 10-byte header).
            Assert.Equal(8, gz(3) And 8)
            Assert.Equal("Screener 2026-12-15.log", Text.Encoding.ASCII.GetString(gz, 10, 23))
            Using reader As New StreamReader(New GZipStream(New MemoryStream(gz), CompressionMode.Decompress))
                Assert.Equal("second day", reader.ReadToEnd())
            End Using
            ' With the "all" mask mode both logs are attached, each as its own .gz.
            Assert.NotNull(Attachment(message, "Screener 2026-12-14.log.gz"))
        End Using
    End Sub

    <Fact>
    Public Sub EmailDialogSendsTheNewestLogZipped()
        Dim folder As String = NewFolder()
        File.WriteAllText(Path.Combine(folder, "Screener 2026-12-14.log"), "first day")
        ' The first log is dated a day back, so the second one is the newest.
        File.SetLastWriteTime(Path.Combine(folder, "Screener 2026-12-14.log"), Now.AddDays(-1))
        File.WriteAllText(Path.Combine(folder, "Screener 2026-12-15.log"), "second day")
        Using smtp As New SmtpPeer.SmtpPeer(Net.IPAddress.Loopback, 25)
            SendFromDialog()
            Zip.ShowEmailDialog(folder, "*.log", "127.0.0.1")

            Dim message As String = Assert.Single(smtp.Messages)
            ' The zip holds a single entry named after the newest log, and its content is that
            ' file's text.
            Using archive As New ZipArchive(New MemoryStream(Attachment(message, "Screener 2026-12-15.log.zip")))
                Dim entry As ZipArchiveEntry = Assert.Single(archive.Entries)
                Assert.Equal("Screener 2026-12-15.log", entry.Name)
                Using reader As New StreamReader(entry.Open())
                    Assert.Equal("second day", reader.ReadToEnd())
                End Using
            End Using
        End Using
    End Sub
End Class
