''' <summary>
''' Plays a file into one session, repeating it when playLoop is set. StopAudio takes no session, so
''' it stops whatever this instance is playing.
''' </summary>
Public MustInherit Class AudioStreamfile
    Implements IDisposable

#Region "Audio Control"

    Public MustOverride Sub StartAudio(ByVal fileName As String, ByVal playLoop As Boolean, ByVal session As ISession)
    Public MustOverride Sub StopAudio()

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
