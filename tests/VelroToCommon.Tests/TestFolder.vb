Module TestFolder
    ''' <summary>A new empty folder under the temp path.</summary>
    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "VelroToCommonTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Waits until the file holds the marker, then returns its text.</summary>
    Function WaitForText(ByVal file As String, ByVal marker As String) As String
        Dim text As String = ""
        For i As Integer = 1 To 100
            If IO.File.Exists(file) Then
                Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    text = reader.ReadToEnd()
                End Using
                If text.Contains(marker) Then Exit For
            End If
            Threading.Thread.Sleep(100)
        Next
        Return text
    End Function
End Module
