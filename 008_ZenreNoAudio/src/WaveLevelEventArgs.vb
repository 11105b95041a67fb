''' <summary>
''' Serializable event data carrying one 16-bit level value, fixed at construction.
''' </summary>
<Serializable()> _
Public Class WaveLevelEventArgs
    Inherits EventArgs

    Public ReadOnly Level As Short

    Public Sub New(ByVal level As Short)
        Me.Level = level
    End Sub

End Class
