Namespace Settings
''' <summary>
''' This class collects the arguments passed to the command line
''' when the application was started.
''' </summary>
Public NotInheritable Class CommandLine

    ''' <summary>
    ''' Hide construtor because CommandLine is a pure
    ''' static class.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Checks whether a parameter was selected During application
    ''' startup.
    ''' </summary>
    ''' <param name="prefix">Parameter name to look for</param>
    ''' <returns>True if the parameter was selected.</returns>
    Public Shared Function HasArgument(ByVal prefix As String) As Boolean
        For Each arg As String In Environment.GetCommandLineArgs
            If [String].Equals(arg, prefix, StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Retreives the value of a commandline parameter.
    ''' </summary>
    ''' <param name="prefix">Name of the parameter to retreive.</param>
    ''' <param name="defaultValue">Returned when the parameter prefix is not found in
    ''' the command line. If this argument is an empty string, a 
    ''' CommandLineParameterNotFoundException is thrown instead.</param>
    ''' <returns>The text that follows the parameter prefix in the first
    ''' argument starting with it.</returns>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")> _
    Public Shared Function GetParameter(ByVal prefix As String, Optional ByVal defaultValue As String = "") As String
        For Each arg As String In Environment.GetCommandLineArgs
            If arg.StartsWith(prefix, StringComparison.InvariantCultureIgnoreCase) Then
                Return arg.Substring(prefix.Length)
            End If
        Next
        If String.IsNullOrEmpty(defaultValue) Then
            Throw New CommandLineParameterNotFoundException(String.Format("Command line parameter '{0}' not found in command line '{1}'", prefix, Environment.CommandLine))
        Else
            Return defaultValue
        End If
    End Function

End Class

End Namespace
