''' <summary>
''' Event data wrapping one session Guid, set in the constructor and exposed read-only.
''' </summary>
Public Class SessionEventArgs
    Inherits EventArgs

    Private _SessionGuid As Guid
    Sub New(ByVal sessionGuid As Guid)
        _SessionGuid = sessionGuid

    End Sub
    Public ReadOnly Property SessionGuid() As Guid
        Get
            Return _SessionGuid
        End Get
    End Property
End Class
