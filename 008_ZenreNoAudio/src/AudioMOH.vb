' Abstract base for a music-on-hold source that tracks the sessions listening to it and reports
' errors. Sessions are kept in a Guid-keyed dictionary. Adding a session subscribes to its unheld
' and ended events, and either event removes the session and unsubscribes, just as an explicit
' RemoveRecipient does. OnError stores the message in LastError before raising ErrorNotification,
' so handlers can read it.
Imports VelroTo.Common
Public MustInherit Class AudioMOH
    Implements IDisposable

#Region "Error Handling"

    Public Event ErrorNotification As EventHandler

    Private _LastError As String
    Public ReadOnly Property LastError() As String
        Get
            Return _LastError
        End Get
    End Property

    Protected Sub OnError(ByVal err As String)
        _LastError = err
        RaiseEvent ErrorNotification(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "Sessions"


    Private _Sessions As New Generic.Dictionary(Of Guid, ISession)

    Public Overridable Sub AddRecipient(ByVal session As ISession)
        AudioControl.Log.WriteLine("AddRecipient {0}", session.PhonecallSessionGuid)
        ' Dictionary.Add throws ArgumentException for a Guid already present, and it does so
        ' before any handlers are attached.
        _Sessions.Add(session.PhonecallSessionGuid, session)
        AddHandler session.SessionUnheld, AddressOf Session_Unheld
        AddHandler session.SessionEnded, AddressOf Session_Ended
    End Sub

    Public Overridable Sub RemoveRecipient(ByVal sessionGuid As Guid)
        AudioControl.Log.WriteLine("RemoveRecipient {0}", sessionGuid)
        Dim s As ISession = Nothing
        ' An unknown Guid is ignored, so a second removal, for example ended arriving after
        ' unheld, does nothing.
        If _Sessions.TryGetValue(sessionGuid, s) Then
            _Sessions.Remove(sessionGuid)
            RemoveHandler s.SessionUnheld, AddressOf Session_Unheld
            RemoveHandler s.SessionEnded, AddressOf Session_Ended
        End If

    End Sub

    Private Sub Session_Unheld(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The sender is converted to ISession; a sender of another type raises
        ' InvalidCastException.
        Dim ps As ISession = sender
        RemoveRecipient(ps.PhonecallSessionGuid)

    End Sub

    Private Sub Session_Ended(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ps As ISession = sender
        RemoveRecipient(ps.PhonecallSessionGuid)
    End Sub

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
