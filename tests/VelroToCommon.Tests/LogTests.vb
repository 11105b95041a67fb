Imports VelroTo.Common
Imports Xunit

Public Class LogTests
    <Fact>
    Public Sub CreateInstanceWritesLevelledLinesToTheDailyFileAndDeletesOldFiles()
        ' Each test gets its own empty folder, so log files from other runs can neither satisfy
        ' nor spoil the assertions.
        Dim folder As String = NewFolder()
        Dim oldLog As String = Path.Combine(folder, "Test 2020-01-01.log")
        Dim oldEmergency As String = Path.Combine(folder, "Test 2020-01-01e.log")
        ' This file is named with the same pattern as the daily log but dated two days back, so it
        ' shows which old files the cleanup keeps.
        Dim recentLog As String = Path.Combine(folder, "Test " & Today.AddDays(-2).ToString("yyyy-MM-dd") & ".log")
        For Each f As String In {oldLog, oldEmergency, recentLog}
            File.WriteAllText(f, "old")
        Next

        ' With 7 passed as the third argument, both old-dated files, the plain one and the "e"
        ' one, must be gone afterwards, while the two-day-old file must stay.
        Log.CreateInstance(folder, "Test ", 7)
        Log.General.WriteLine("caller {0} on line {1}", "Anna", "3")
        ' Verbose is below the level General writes at, so this line must not reach the file.
        Log.General.WriteVerbose("not at this level")
        Log.General.WriteError("hybrid failed")
        Log.CloseInstance()

        ' The log may still be writing after CloseInstance returns, so the test polls the file
        ' until the closing marker appears.
        Dim text As String = WaitForText(Path.Combine(folder, "Test " & Today.ToString("yyyy-MM-dd") & ".log"), "Log ended")
        ' The level and source columns are padded to a fixed width, so the expected text includes
        ' the run of spaces.
        Assert.Contains("Info       - General    - caller Anna on line 3", text)
        Assert.Contains("Error      - General    - hybrid failed", text)
        Assert.DoesNotContain("not at this level", text)
        Assert.False(File.Exists(oldLog))
        Assert.False(File.Exists(oldEmergency))
        Assert.True(File.Exists(recentLog))
    End Sub

    <Fact>
    Public Sub SwitchWritesOnlyLevelsUpToItsOwn()
        Dim folder As String = NewFolder()
        Using fileLog As New FileLog(folder, "Switch ", 7)
            ' At level Warning, only the warning and error calls below should be written until
            ' Level is raised.
            Dim switch As New SwitchLog("Filter", "Filter", TraceLevel.Warning, fileLog)
            switch.WriteVerbose("verbose line")
            switch.WriteLine("info line")
            switch.WriteWarning("warning line")
            switch.WriteError("error {0}", "line")
            ' Raising Level on the same instance takes effect from the next call on.
            switch.Level = TraceLevel.Verbose
            switch.WriteVerbose("verbose now")
        End Using

        Dim text As String = WaitForText(Path.Combine(folder, "Switch " & Today.ToString("yyyy-MM-dd") & ".log"), "Log ended")
        Assert.DoesNotContain("verbose line", text)
        Assert.DoesNotContain("info line", text)
        Assert.Contains("Warning    - Filter     - warning line", text)
        Assert.Contains("Error      - Filter     - error line", text)
        Assert.Contains("Verbose    - Filter     - verbose now", text)
    End Sub
End Class
