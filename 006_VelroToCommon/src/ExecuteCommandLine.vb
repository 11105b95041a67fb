''' <summary>
''' Execute Command line and return results
''' </summary>
Public Class ExecuteCommandLine

    ''' <summary>
    ''' Executes the specified Command line and returns the results
    ''' </summary>
    ''' <param name="filename">The command to execute</param>
    ''' <param name="arguments">The arguments to pass to the command</param>
    ''' <returns>The command line results</returns>
    Public Shared Function ExecuteReadOutput(ByVal filename As String, ByVal arguments As String) As String
        Dim s As String

        Using p As New Process
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.RedirectStandardError = True
            p.StartInfo.RedirectStandardInput = True
            p.StartInfo.CreateNoWindow = True

            p.StartInfo.UseShellExecute = False

            p.StartInfo.FileName = filename
            p.StartInfo.Arguments = arguments
            p.Start()
            ' Nothing is written to the command and its errors are not returned: input ends at
            ' once and the errors are drained, so neither can hold the command up.
            p.StandardInput.Close()
            p.BeginErrorReadLine()

            p.WaitForExit(5000)

            s = p.StandardOutput.ReadToEnd
        End Using

        Return s
    End Function


    ''' <summary>
    ''' Executes the specified Command line
    ''' </summary>
    ''' <param name="filename">The command to execute</param>
    ''' <param name="arguments">The arguments to pass to the command</param>
    Public Shared Sub Execute(ByVal filename As String, ByVal arguments As String)
        Using pProcess As New System.Diagnostics.Process
            pProcess.StartInfo.CreateNoWindow = True

            pProcess.StartInfo.UseShellExecute = False

            pProcess.StartInfo.FileName = filename
            pProcess.StartInfo.Arguments = arguments
            pProcess.Start()

            pProcess.WaitForExit(5000)
        End Using
    End Sub
End Class
