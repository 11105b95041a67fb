''' <summary>
''' Exception with a message; its Friend constructor limits creation to this assembly.
''' </summary>
Public Class CommandLineParameterNotFoundException
    Inherits Exception

    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
