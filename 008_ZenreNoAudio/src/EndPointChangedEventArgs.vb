' Serializable event data pairing the previous and the new IPEndPoint of a change, both captured
' at construction and exposed read-only.
Imports System.Net

<Serializable()> _
Public Class EndPointChangedEventArgs
    Inherits EventArgs

    Private _OldEndPoint As IPEndPoint
    Private _NewEndPoint As IPEndPoint

    ''' <summary>
    ''' Both arguments are stored as given, including Nothing, and are never compared with each
    ''' other.
    ''' </summary>
    Public Sub New(ByVal oldEndPoint As IPEndPoint, ByVal newEndPoint As IPEndPoint)
        _OldEndPoint = oldEndPoint
        _NewEndPoint = newEndPoint
    End Sub

    Public ReadOnly Property OldEndPoint() As IPEndPoint
        Get
            Return _OldEndPoint
        End Get
    End Property
    Public ReadOnly Property NewEndPoint() As IPEndPoint
        Get
            Return _NewEndPoint
        End Get
    End Property
End Class
