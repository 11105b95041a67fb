''' <summary>
''' The state object handed to an asynchronous send, returned when the send completes.
''' </summary>
Public Class DataSentEventArgs
    Inherits EventArgs

    Public Sub New(ByVal state As Object)
        Me.State = state
    End Sub

    Public ReadOnly Property State As Object
End Class
