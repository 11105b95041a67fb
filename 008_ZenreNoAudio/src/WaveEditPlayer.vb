' Abstract base for an audio player built around an AudioSoundEditor. Subclasses supply
' device-menu setup, file loading, transport control and cleanup, and raise the four state events
' through the OnSound helpers. Dispose routes to CleanUp once, so subclasses put their resource
' release there.
Imports System.Windows.Forms

Public MustInherit Class WaveEditPlayer
    Implements IDisposable

    Public Event SoundDone As EventHandler
    Public Event SoundPlaying As EventHandler
    Public Event SoundStopped As EventHandler
    Public Event SoundPaused As EventHandler

    ''' <summary>
    ''' The returned menu item has the same type that InitPlayer and SetPlayerOutput accept, so it
    ''' can be passed straight to either.
    ''' </summary>
    Public MustOverride Function InitOutputs(ByVal ToolStripDropDownButtonDevice As ToolStripDropDownButton, ByVal deviceSelected As EventHandler) As ToolStripMenuItem
    Public MustOverride Sub InitPlayer(ByVal output As ToolStripMenuItem)
    Public MustOverride Sub SetPlayerOutput(ByVal output As ToolStripMenuItem)

    Public MustOverride Sub StartPlayer()
    Public MustOverride Sub PausePlayer()
    Public MustOverride Sub StopPlayer()
    Public MustOverride Sub LoadFile(ByVal filename As String)
    Public MustOverride Sub LoadFileRAW(ByVal filename As String, ByVal bitRate As Integer, ByVal sampleRate As Integer, ByVal channels As Integer)
    Public MustOverride Sub CleanUp()
    Public MustOverride Sub PlayFromStart()
    Public MustOverride Sub DeleteSelection()

    Private _Editor As AudioSoundEditor.AudioSoundEditor
    ''' <summary>
    ''' Plain settable reference; assigning it subscribes to nothing and leaves any previous editor
    ''' untouched.
    ''' </summary>
    Public Property Editor() As AudioSoundEditor.AudioSoundEditor
        Get
            Return _Editor
        End Get
        Set(ByVal value As AudioSoundEditor.AudioSoundEditor)
            _Editor = value
        End Set
    End Property

    ''' <summary>
    ''' A Visual Basic event can only be raised by its declaring class, so subclasses raise these
    ''' events through these helpers; an override can act before raising the event or instead of
    ''' raising it.
    ''' </summary>
    Public Overridable Sub OnSoundDone()
        RaiseEvent SoundDone(Me, EventArgs.Empty)
    End Sub
    Public Overridable Sub OnSoundPlaying()
        RaiseEvent SoundPlaying(Me, EventArgs.Empty)
    End Sub
    Public Overridable Sub OnSoundStopped()
        RaiseEvent SoundStopped(Me, EventArgs.Empty)
    End Sub
    Public Overridable Sub OnSoundPaused()
        RaiseEvent SoundPaused(Me, EventArgs.Empty)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' CleanUp runs only on the first Dispose(True); a call with disposing False only marks the
        ' object as disposed.
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' No finalizer is declared here, so suppressing finalization matters only if a subclass
        ' adds one.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class
