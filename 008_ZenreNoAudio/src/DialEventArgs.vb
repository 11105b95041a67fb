''' <summary>
''' Event data carrying one number string, set at construction and exposed read-only through Number.
''' </summary>
Public Class DialEventArgs
    Inherits EventArgs

    Private _Number As String

    Sub New(ByVal number As String)
        _Number = number
    End Sub

    Public ReadOnly Property Number() As String
        Get
            Return _Number
        End Get
    End Property
End Class
