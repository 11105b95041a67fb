''' <summary>
''' Shows a caption and an indeterminate marquee progress bar while a long editor operation runs,
''' and closes itself when the supplied editor reports that loading, editing, exporting or wave
''' analysis has finished. The editor is held in a WithEvents field, so the Handles clauses bind to
''' that instance only once the constructor assigns it. The operation should therefore start after
''' the dialog is built, or an early completion event would be missed. When the form closes,
''' clearing the field detaches every handler, so later editor events no longer reach the closed
''' form.
''' </summary>
Public Class DialogWaveProgress
    Public Sub New(ByVal editor As AudioSoundEditor.AudioSoundEditor, ByVal text As String, ByVal percent As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Editor = editor
        Me.Label1.Text = text

        Me.ProgressBar1.Style = ProgressBarStyle.Marquee
    End Sub

    Private WithEvents _Editor As AudioSoundEditor.AudioSoundEditor

    Private Sub _AudioSoundRecorder_RecordingFinalizationDone(ByVal sender As Object, ByVal e As AudioSoundEditor.SoundLoadingDoneEventArgs) Handles _Editor.SoundLoadingDone
        Me.Close()
    End Sub

    Private Sub _AudioSoundRecorder_SoundEditDone(ByVal sender As Object, ByVal e As AudioSoundEditor.SoundEditDoneEventArgs) Handles _Editor.SoundEditDone
        Me.Close()
    End Sub

    Private Sub _AudioSoundRecorder_SoundExportDone(ByVal sender As Object, ByVal e As AudioSoundEditor.SoundExportDoneEventArgs) Handles _Editor.SoundExportDone
        Me.Close()
    End Sub

    Private Sub _AudioSoundRecorder_WaveAnalysisPerc(ByVal sender As Object, ByVal e As AudioSoundEditor.WaveAnalysisPercEventArgs) Handles _Editor.WaveAnalysisPerc
    End Sub
    Private Delegate Sub UpdateProgressDelegate(ByVal percentage As Integer)
    Private Sub UpdateProgress(ByVal percentage As Integer)
        ProgressBar1.Value = percentage
    End Sub

    Private Sub _AudioSoundRecorder_WaveAnalysisStop(ByVal sender As Object, ByVal e As AudioSoundEditor.WaveAnalysisStopEventArgs) Handles _Editor.WaveAnalysisStop
        Me.Close()
    End Sub

    Private Sub DialogWaveProgress_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        _Editor = Nothing
    End Sub
End Class
