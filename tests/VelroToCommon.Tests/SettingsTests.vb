Imports VelroTo.Common
Imports VelroTo.Common.Settings
Imports Xunit

Public Class IniFileTests
    <Fact>
    Public Sub SavedSettingsReadBack()
        ' The file lives in a fresh folder, so the first save has to create it.
        Dim file As String = Path.Combine(NewFolder(), "settings.ini")
        Assert.True(IniFile.SaveIniSetting(file, "Audio", "Device", "Headset"))
        ' A Single is saved through its own overload and read back later with a Single default,
        ' which picks the typed getter.
        Assert.True(IniFile.SaveIniSetting(file, "Audio", "Gain", 1.5F))
        Assert.True(IniFile.SaveIniSetting(file, "SIP", "Port", "5062"))
        ' Saving an existing key again replaces its value rather than adding a second Device line,
        ' as the last assertion counts.
        Assert.True(IniFile.SaveIniSetting(file, "Audio", "Device", "Speaker"))
        ' The colour is stored as three comma-separated components, the form GetIniSettingRGB
        ' parses into Color.FromArgb(10, 20, 30).
        Assert.True(IniFile.SaveIniSetting(file, "Clock", "Colour", "10,20,30"))

        ' Section and key are matched regardless of case: "audio" and "device" find the value
        ' written under "Audio" and "Device".
        Assert.Equal("Speaker", IniFile.GetIniSetting(file, "audio", "device"))
        Assert.Equal(1.5F, IniFile.GetIniSetting(file, "Audio", "Gain", 0.0F))
        ' The port was saved as the text "5062". The Integer default 0 selects the Integer read,
        ' which returns 5062.
        Assert.Equal(5062, IniFile.GetIniSetting(file, "SIP", "Port", 0))
        Assert.Equal(Drawing.Color.FromArgb(10, 20, 30), IniFile.GetIniSettingRGB(file, "Clock", "Colour"))
        ' Counting lines that start with "Device=" shows that the overwrite left exactly one
        ' entry.
        Assert.Equal(1, IO.File.ReadAllLines(file).Count(Function(l) l.StartsWith("Device=")))
    End Sub

    <Fact>
    Public Sub MissingFileSectionOrKeyGivesTheDefault()
        Dim file As String = Path.Combine(NewFolder(), "settings.ini")
        ' Before any save the file does not exist yet, and the read returns the default instead of
        ' failing.
        Assert.Equal("none", IniFile.GetIniSetting(file, "Audio", "Device", "none"))
        IniFile.SaveIniSetting(file, "Audio", "Device", "Headset")

        ' The file and section exist but the key does not, so the default 8000 comes back.
        Assert.Equal(8000, IniFile.GetIniSetting(file, "Audio", "Rate", 8000))
        ' With no default argument, a missing section gives an empty string.
        Assert.Equal("", IniFile.GetIniSetting(file, "Video", "Device"))
        ' A missing colour key gives Color.Empty.
        Assert.Equal(Drawing.Color.Empty, IniFile.GetIniSettingRGB(file, "Clock", "Colour"))
        IniFile.SaveIniSetting(file, "Audio", "Gain", "")
        ' A key saved with an empty value is read like a missing one when a Single is asked for,
        ' so the default 0.5 comes back.
        Assert.Equal(0.5F, IniFile.GetIniSetting(file, "Audio", "Gain", 0.5F))
    End Sub

    <Fact>
    Public Sub AsyncSaveIsWrittenInTheBackground()
        Dim file As String = Path.Combine(NewFolder(), "settings.ini")
        ' The call returns True at once, but the write happens later in the background, so the
        ' value is polled below.
        Assert.True(IniFile.SaveIniSettingAsync(file, "Clock", "Format", "24h"))

        Dim value As String = ""
        ' The loop tries up to 50 times at 100 ms, about five seconds, and stops at the first
        ' non-empty read.
        For i As Integer = 1 To 50
            value = IniFile.GetIniSetting(file, "Clock", "Format")
            If value.Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal("24h", value)
    End Sub
End Class

Public Class CommandLineTests
    <Fact>
    Public Sub FindsSwitchesAndParameters()
        ' The test host's own command line: its first switch is known here.
        Dim firstSwitch As String = Environment.GetCommandLineArgs()(1)

        ' The switch is found even when upper-cased, so matching ignores case.
        Assert.True(CommandLine.HasArgument(firstSwitch.ToUpperInvariant()))
        Assert.False(CommandLine.HasArgument("/no-such-switch"))
        ' Given the first two characters as a prefix, GetParameter returns the rest of that
        ' argument. For example, an argument "-xfoo" with prefix "-x" gives "foo".
        Assert.Equal(firstSwitch.Substring(2), CommandLine.GetParameter(firstSwitch.Substring(0, 2)))
    End Sub

    <Fact>
    Public Sub MissingParameterThrowsUnlessADefaultIsGiven()
        Assert.Equal("studio", CommandLine.GetParameter("/no-such-parameter=", "studio"))
        ' Without a default, a missing parameter throws CommandLineParameterNotFoundException
        ' rather than returning an empty string.
        Assert.Throws(Of CommandLineParameterNotFoundException)(Function() CommandLine.GetParameter("/no-such-parameter="))
    End Sub
End Class

Public Class HelperTests
    <Fact>
    Public Sub AesRoundTripsAndMd5GivesTheHexDigest()
        Dim aes As New SimpleAES()
        ' The cipher text must differ from the plain text, and the same instance must decrypt it
        ' back.
        Dim cipher As String = aes.Encrypt("caller details")
        Assert.NotEqual("caller details", cipher)
        Assert.Equal("caller details", aes.Decrypt(cipher))
        ' The digest is expected as 32 lowercase hex characters.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", SimpleMD5.ComputeHash("abc"))
    End Sub

    <Fact>
    Public Sub ExecutesCommandLines()
        ' The output is returned with echo's trailing line feed intact.
        Assert.Equal("on air" & vbLf, ExecuteCommandLine.ExecuteReadOutput("echo", "on air"))
        ' A command that reads its input and writes much to its errors still ends with its output.
        Dim reads = Threading.Tasks.Task.Run(Function() ExecuteCommandLine.ExecuteReadOutput("sh", "-c ""cat; head -c 200000 /dev/zero >&2; echo done"""))
        ' The command runs on a task, so a hang fails the test after 20 seconds instead of
        ' blocking the run. The test passes only if cat sees the end of its input and the 200000
        ' bytes on standard error do not stall the child. Only standard output is returned.
        Assert.True(reads.Wait(20000))
        Assert.Equal("done" & vbLf, reads.Result)

        Dim marker As String = Path.Combine(NewFolder(), "ran")
        ' The assertion right after the call expects the file to exist already when Execute
        ' returns.
        ExecuteCommandLine.Execute("touch", marker)
        Assert.True(File.Exists(marker))
    End Sub
End Class
