' Provides a modal editor for one audio file: an AudioSoundEditor control loads it, draws its
' waveform, and supports playback, cut, paste, undo, per-channel level changes, normalization,
' markers and export to WAVE. Playback goes through the WaveEditPlayer passed to the constructor,
' whose SoundPlaying, SoundPaused, SoundStopped and SoundDone events drive the toolbar buttons and
' the playback line. Loads, edits and exports complete asynchronously through editor events; a
' successful load or edit queues a full waveform analysis with BeginInvoke and shows a
' DialogWaveProgress. _WaveAnalysisActive blocks level and normalize actions until
' WaveAnalysisDone clears it. _Modified records unsaved changes and is checked when the form
' closes.
Imports VelroTo.Common
Imports System.Runtime.InteropServices
Imports System.IO


Public Class DialogWaveEdit

#Region "Fields"
    ''' <summary>
    ''' Shared, so the folder last chosen in Save carries over to every editor opened later in the
    ''' same process; Save updates it and the open dialog starts from it.
    ''' </summary>
    Private Shared _InitialDirectory As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments

    ''' <summary>
    ''' Shared like the folder; Save replaces it with the file name last chosen, so the next dialog
    ''' suggests that name.
    ''' </summary>
    Private Shared _DefaultFileName As String = "phonecall.wav"

    ''' <summary>
    ''' True only while GenerateMarkerList rebuilds the combo, so that SelectedIndexChanged ignores
    ''' the selection changes the rebuild causes.
    ''' </summary>
    Private _UpdatingMarkerList As Boolean

    ''' <summary>
    ''' Set by cut, paste, undo, marker insert and remove, and the Delete key; SoundExportDone is
    ''' the only place that clears it, and only after a successful export. While it is true, closing
    ''' the form asks whether to save.
    ''' </summary>
    Private _Modified As Boolean

    Private ReadOnly _Filename As String
    ''' <summary>
    ''' Bit rate, sample rate and channel count are used only when the file's extension is not in
    ''' SupportedExtensions, where they are passed to LoadFileRAW.
    ''' </summary>
    Private _BitRate As Integer
    Private _SampleRate As Integer
    Private _Channels As Integer

    ''' <summary>
    ''' Holds the most recent progress dialog; each ShowProgress call replaces it, and CloseProgress
    ''' disposes whichever one it holds at that moment.
    ''' </summary>
    Private _ProgessDialog As DialogWaveProgress

    ''' <summary>
    ''' Key is the marker position in milliseconds, value is the id of its vertical line.
    ''' SortedList keeps the combo in ascending time order.
    ''' </summary>
    Private _Markers As New SortedList(Of Integer, Integer)

    ''' <summary>
    ''' Last vertical line id given to a marker. Id 0 is the playback position line.
    ''' </summary>
    Private _NextMarkerLineId As Short = 0

    Private _WaveAnalysisActive As Boolean

    ''' <summary>
    ''' Upper-case extensions with a leading dot, matched against FileInfo.Extension after it is
    ''' upper-cased. Any other extension, or no extension, sends the file to the raw loader.
    ''' </summary>
    Private Shared SupportedExtensions As List(Of String) = _
        New List(Of String) (New String(){".WAV", ".MP3", ".MP2", ".MP1", ".MP4", ".AAC", ".MP3", ".M4A"})

    ''' <summary>
    ''' Selection saved by ChangeLevel and Normalize before an effect is applied. WaveAnalysisDone
    ''' puts it back after the reanalysis and then resets these three fields.
    ''' </summary>
    Private _CurrentSelectionAvailable As Boolean = False
    Private _CurrentBeginSelectionInMs As Integer = 0
    Private _CurrentEndSelectionInMs As Integer = 0

    Private _PeakAvailable As Boolean

    ''' <summary>
    ''' WithEvents lets the _Player_Sound* handlers below attach to the player's events through
    ''' Handles clauses.
    ''' </summary>
    Private WithEvents _Player As WaveEditPlayer
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Runs only the designer setup. Filename, format and player stay at their defaults.
    ''' </summary>
    Protected Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Create new screen.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByVal bitRate As Integer, ByVal sampleRate As Integer, ByVal channels As Integer, ByVal player As WaveEditPlayer)

        ' This call is required by the designer.
        InitializeComponent()

        Log.General.WriteVerbose("Opening wave editor")
        ' Swaps the tool strip's default renderer for a plain ToolStripRenderer instance.
        ToolStrip1.Renderer = New ToolStripRenderer

        _Filename = filename
        _BitRate = bitRate
        _SampleRate = sampleRate
        _Channels = channels
        _Player = player
        ' Hands the player the same editor control this form drives, before Load calls any player
        ' method.
        _Player.Editor = AudioSoundEditor1
    End Sub
#End Region

#Region "Private/Protected methods and properties"
    ''' <summary>
    ''' Turns the editor's return codes into exceptions carrying the function name and the enum name
    ''' of the code, formatted as "InitEditor - &lt;code name&gt;". Callers depend on a surrounding
    ''' Try to log and show the message.
    ''' </summary>
    Public Shared Sub CheckEditorError(ByVal rc As AudioSoundEditor.enumErrorCodes, ByVal functionName As String)
        If rc <> AudioSoundEditor.enumErrorCodes.AUDIOEDITOR_ERROR_OK Then
            Throw New Exception(String.Format("{0} - {1}", functionName, rc.ToString))
        End If
    End Sub

    ''' <summary>
    ''' The form owns the player passed to its constructor and disposes it here.
    ''' </summary>
    Private Sub DialogWaveEdit_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If _Player IsNot Nothing Then
            _Player.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The order of steps matters: output devices are listed first because without a usable output
    ''' the editor is never initialized; next come editor setup, the player with its chosen output,
    ''' the waveform analyzer window, and its settings; only then is the file loaded and the
    ''' playback line added.
    ''' </summary>
    Private Sub DialogWaveEdit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Log.General.WriteVerbose("DialogWaveEdit_Load")

            Dim currentOutputItem As ToolStripMenuItem = Nothing
            ' InitOutputs fills the drop-down, wires each item to OutputDevice_Click, and returns
            ' the item for the current device, or Nothing.
            currentOutputItem = _Player.InitOutputs(ToolStripDropDownButtonDevice, AddressOf Me.OutputDevice_Click)

            If ToolStripDropDownButtonDevice.DropDownItems.Count = 0 Then
                Close()
            End If
            ' When no current device was reported, the first listed device is checked and used.
            If currentOutputItem Is Nothing AndAlso ToolStripDropDownButtonDevice.DropDownItems.Count > 0 Then
                currentOutputItem = ToolStripDropDownButtonDevice.DropDownItems(0)
                currentOutputItem.Checked = True
            End If

            ' Reached only when the drop-down is empty. The method returns before the editor is
            ' initialized.
            If currentOutputItem Is Nothing Then
                MessageBox.Show("Could not launch wave editor.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Return
            End If

            CheckEditorError(AudioSoundEditor1.InitEditor, "InitEditor")
            AudioSoundEditor1.SetStoreMode(AudioSoundEditor.enumStoreModes.AUDIOEDITOR_STOREMODEWAVE)
            ' SetStoreMode returns no code, so its outcome is read from LastError.
            CheckEditorError(AudioSoundEditor1.LastError, "SetStoreMode")
            AudioSoundEditor1.UndoEnable(True)

            _Player.InitPlayer(currentOutputItem)

            _Player.SetPlayerOutput(currentOutputItem)
            LabelPlayback.Text = "Playback: " + currentOutputItem.Text

            ' The analyzer is drawn in the form's own window at the picture box's position and
            ' size, so the picture box only sets the layout.
            CheckEditorError(AudioSoundEditor1.DisplayWaveformAnalyzer.Create(Me.Handle, Me.PictureBoxWav.Left, Me.PictureBoxWav.Top, Me.PictureBoxWav.Width, Me.PictureBoxWav.Height), "DisplayWaveformAnalyzer.Create")

            ' Read-modify-write, so settings that are not touched here keep the values the editor
            ' already had.
            Dim waveformAnalyzerSettings2 As New AudioSoundEditor.WAVEFORM_ANALYZER_SETTINGS_2
            CheckEditorError(AudioSoundEditor1.DisplayWaveformAnalyzer.GetGraphicalSettings2(waveformAnalyzerSettings2), "DisplayWaveformAnalyzer.GetGraphicalSettings2")
            waveformAnalyzerSettings2.bRulerAmplitudeVisibleLeft = True
            waveformAnalyzerSettings2.bRulerAmplitudeVisibleRight = True
            waveformAnalyzerSettings2.bScrollbarVisibleBottom = False
            waveformAnalyzerSettings2.nScaleType = AudioSoundEditor.enumVolumeScales.AE_SCALE_PERCENT
            CheckEditorError(AudioSoundEditor1.DisplayWaveformAnalyzer.SetGraphicalSettings2(waveformAnalyzerSettings2), "DisplayWaveformAnalyzer.SetGraphicalSettings2")

            Dim fileInfo As New FileInfo(_Filename)
            Dim extension As String = fileInfo.Extension.ToUpperInvariant
            ' "call.Mp3" becomes ".MP3", which matches and is loaded normally; "call.raw" does not
            ' match, so it is loaded as raw data using the constructor's format values.
            If SupportedExtensions.Contains(extension) Then
                _Player.LoadFile(_Filename)
            Else
                _Player.LoadFileRAW(_Filename, _BitRate, _SampleRate, _Channels)
            End If

            ' Line id 0 is the playback position line. It is white, in peak mode, and hidden until
            ' SoundPlaying shows it. Marker lines start at id 1 because _NextMarkerLineId is
            ' incremented before each use.
            AudioSoundEditor1.DisplayWaveformAnalyzer.VerticalLineAdd(CShort(0), 0, Drawing.Color.White, AudioSoundEditor.enumWaveformLineModes.AE_LINE_PEAK, CShort(1))
            AudioSoundEditor1.DisplayWaveformAnalyzer.VerticalLineShow(0, False)

        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A delegate type so ShowProgress can be queued with its arguments through BeginInvoke.
    ''' Because ShowDialog is modal, queuing lets the calling handler return before the modal loop
    ''' starts.
    ''' </summary>
    Private Delegate Sub ShowProgressDelegate(ByVal text As String, ByVal percentages As Boolean)
    Private Sub ShowProgress(ByVal text As String, ByVal percentages As Boolean)
        ' Each call creates a new dialog bound to the editor control; the text and the percentages
        ' flag are passed straight through.
        _ProgessDialog = New DialogWaveProgress(Me.AudioSoundEditor1, text, percentages)
        _ProgessDialog.ShowDialog()
    End Sub

    Private Sub CloseProgress()
        If _ProgessDialog IsNot Nothing Then
            _ProgessDialog.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Playback stops before the switch. Only the clicked item becomes checked and is given to the
    ''' player; every other item is unchecked.
    ''' </summary>
    Protected Sub OutputDevice_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.StopPlayback()

        For Each item As ToolStripMenuItem In ToolStripDropDownButtonDevice.DropDownItems
            If item Is sender Then
                item.Checked = True
                _Player.SetPlayerOutput(item)
                LabelPlayback.Text = "Playback: " + item.Text
            Else
                item.Checked = False
            End If
        Next
    End Sub

    Private Sub ToolStripButtonPlay_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonPlay.Click
        Play()
    End Sub

    ''' <summary>
    ''' The buttons are set at once for quick feedback. The player's SoundPlaying event later sets
    ''' the same states.
    ''' </summary>
    Private Sub Play()
        Dim NewPlayer As Boolean
        If ToolStripButtonPause.Enabled Then
            'Wir laden das File nur, wenn nicht Pause ist
            NewPlayer = False
        Else
            NewPlayer = True
        End If

        Me.ToolStripButtonStopPlaying.Enabled = True
        Me.ToolStripButtonPlay.Enabled = False
        Me.ToolStripButtonPause.Enabled = True

        _Player.StartPlayer()
    End Sub

    Private Sub ToolStripButtonSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonSave.Click
        Save()
    End Sub

    Private Sub ToolStripButtonPause_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonPause.Click
        Pause()
    End Sub
    ''' <summary>
    ''' Mirrors the states set by _Player_SoundPaused, so the toolbar is right even before that
    ''' event arrives.
    ''' </summary>
    Private Sub Pause()
        Me.ToolStripButtonStopPlaying.Enabled = True
        Me.ToolStripButtonPlay.Enabled = True
        Me.ToolStripButtonPause.Enabled = False
        _Player.PausePlayer()
    End Sub

    Private Function Save() As Boolean
        ' A Static local in an instance method, so the chosen filter is remembered for each form
        ' instance across saves and starts at the stereo entry.
        Static DefaultSavePosition As Integer = 1

        Try
            Dim saveFileDialog1 As New SaveFileDialog
            saveFileDialog1.InitialDirectory = _InitialDirectory
            saveFileDialog1.FileName = _DefaultFileName
            saveFileDialog1.DefaultExt = "wav"
            saveFileDialog1.Filter = "Stereo WAVE file (*.wav)|*.wav|Mono WAVE file (*.wav)|*.wav"
            ' Filter index 1 is the stereo entry and 2 is the mono entry; the Select below depends
            ' on that order.
            saveFileDialog1.FilterIndex = DefaultSavePosition
            If saveFileDialog1.ShowDialog(Me) = DialogResult.OK Then
                Dim fileInfo As New FileInfo(saveFileDialog1.FileName)
                ' The folder is remembered only if it exists, while the file name is always
                ' remembered.
                If fileInfo.Directory.Exists Then
                    _InitialDirectory = fileInfo.DirectoryName
                End If
                _DefaultFileName = fileInfo.Name
                DefaultSavePosition = saveFileDialog1.FilterIndex

                AudioSoundEditor1.EncodeFormats.FormatToUse = AudioSoundEditor.enumEncodingFormats.AUDIOEDIT_FORMAT_WAVE
                ' Both choices export 48000 Hz, 16-bit WAVE; only the channel count differs, 2 for
                ' stereo and 1 for mono.
                Select Case saveFileDialog1.FilterIndex
                    Case 1
                        AudioSoundEditor1.ExportToFile(48000, 2, 16, 0, -1, saveFileDialog1.FileName)
                    Case 2
                        AudioSoundEditor1.ExportToFile(48000, 1, 16, 0, -1, saveFileDialog1.FileName)
                    Case Else
                        Throw New NotImplementedException
                End Select

                ' Export completes later and reports through SoundExportDone, which clears the
                ' modified flag once the export has succeeded.
                Return True
            Else
                ' Cancelling the dialog returns False. A caught exception also ends the function
                ' without a Return, so VB returns False there too.
                Return False
            End If
        Catch ex As Exception
            Log.General.WriteError(ex.Message)
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' Needs a non-empty selection; with no selection or a zero-length one, nothing happens. The
    ''' range is copied before it is deleted, so the clipboard holds the removed audio for a later
    ''' paste.
    ''' </summary>
    Private Sub ToolStripButtonCut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonCut.Click
        Dim bSelAvailable As Boolean = False
        Dim nSelBegin As Integer = 0
        Dim nSelEnd As Integer = 0
        Me.AudioSoundEditor1.DisplayWaveformAnalyzer.GetSelection(bSelAvailable, nSelBegin, nSelEnd)
        If bSelAvailable = False Then Exit Sub

        If nSelBegin = nSelEnd Then Exit Sub

        AudioSoundEditor1.CopyRangeToClipboard(nSelBegin, nSelEnd)

        AudioSoundEditor1.DeleteRange(nSelBegin, nSelEnd)

        _Modified = True
    End Sub

    ''' <summary>
    ''' Pastes at the start of the selection, or at 0 when there is none, such as at 2500 ms when
    ''' 2500–4000 is selected. The editor is left in insert loading mode afterwards.
    ''' </summary>
    Private Sub ToolStripButtonPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonPaste.Click
        Dim bSelAvailable As Boolean = False
        Dim nSelBegin As Integer = 0
        Dim nSelEnd As Integer = 0
        Me.AudioSoundEditor1.DisplayWaveformAnalyzer.GetSelection(bSelAvailable, nSelBegin, nSelEnd)
        If bSelAvailable = True Then
            Me.AudioSoundEditor1.SetInsertPos(nSelBegin)
        Else
            Me.AudioSoundEditor1.SetInsertPos(0)
        End If
        Me.AudioSoundEditor1.SetLoadingMode(AudioSoundEditor.enumLoadingModes.AUDIOEDITOR_LOADINGMODEINSERT)
        Me.AudioSoundEditor1.LoadSoundFromClipboard()

        _Modified = True
    End Sub

    Private Sub ToolStripButtonUndo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonUndo.Click
        Undo()
    End Sub
    ''' <summary>
    ''' Marks the sound modified whether or not an undo step was actually available.
    ''' </summary>
    Private Sub Undo()
        AudioSoundEditor1.UndoApply()
        _Modified = True
    End Sub

    Private Sub ToolStripButtonStopPlaying_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonStopPlaying.Click
        Me.StopPlayback()
    End Sub

    Private Sub StopPlayback()
        _Player.StopPlayer()
    End Sub

    Private Sub ToolStripButtonZoomIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonZoomIn.Click
        ZoomIn()
    End Sub
    ''' <summary>
    ''' With a selection, zooms to exactly that range; without one, zooms one step.
    ''' </summary>
    Private Sub ZoomIn()
        Dim bSelAvailable As Boolean = False
        Dim nSelBegin As Integer = 0
        Dim nSelEnd As Integer = 0
        Me.AudioSoundEditor1.DisplayWaveformAnalyzer.GetSelection(bSelAvailable, nSelBegin, nSelEnd)

        If bSelAvailable = True Then
            AudioSoundEditor1.DisplayWaveformAnalyzer.ZoomToSelection(True)
        Else
            AudioSoundEditor1.DisplayWaveformAnalyzer.ZoomIn()
        End If
    End Sub

    Private Sub ToolStripButtonZoomOut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonZoomOut.Click
        ZoomOut()
    End Sub
    Private Sub ZoomOut()
        AudioSoundEditor1.DisplayWaveformAnalyzer.ZoomOut()
    End Sub

    Private Sub ToolStripButtonZoomFull_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonZoomFull.Click
        ZoomFull()
    End Sub
    Private Sub ZoomFull()
        AudioSoundEditor1.DisplayWaveformAnalyzer.ZoomToFullSound()
    End Sub

    Private Sub ToolStripButtonInsertMarker_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonInsertMarker.Click
        InsertMarker()
    End Sub
    ''' <summary>
    ''' Adds a marker at the selection start, or at 0 when there is no selection. A position that
    ''' already has a marker is ignored, yet the modified flag is still set and the list is still
    ''' rebuilt. For example, selecting 1500–4000 as the first marker adds line id 1 at 1500 ms.
    ''' </summary>
    Private Sub InsertMarker()
        Dim bSelAvailable As Boolean = False
        Dim nSelBegin As Integer = 0
        Dim nSelEnd As Integer = 0
        Me.AudioSoundEditor1.DisplayWaveformAnalyzer.GetSelection(bSelAvailable, nSelBegin, nSelEnd)

        If bSelAvailable = True Then
            If Not _Markers.ContainsKey(nSelBegin) Then
                ' Ids only ever increase; an id freed by RemoveMarker is not handed out again.
                _NextMarkerLineId = CShort(_NextMarkerLineId + 1)
                Me.AudioSoundEditor1.DisplayWaveformAnalyzer.VerticalLineAdd(_NextMarkerLineId, nSelBegin, Drawing.Color.Yellow, AudioSoundEditor.enumWaveformLineModes.AE_LINE_MARKER, CShort(1))
                _Markers.Add(nSelBegin, _NextMarkerLineId)
            End If
        Else
            If Not _Markers.ContainsKey(0) Then
                _NextMarkerLineId = CShort(_NextMarkerLineId + 1)
                Me.AudioSoundEditor1.DisplayWaveformAnalyzer.VerticalLineAdd(_NextMarkerLineId, 0, Drawing.Color.Yellow, AudioSoundEditor.enumWaveformLineModes.AE_LINE_MARKER, CShort(1))
                _Markers.Add(0, _NextMarkerLineId)
            End If
        End If

        _Modified = True

        GenerateMarkerList()
    End Sub

    Private Sub ToolStripButtonRemoveMarker_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonRemoveMarker.Click
        RemoveMarker()
    End Sub
    ''' <summary>
    ''' The combo item holds only the position, so the line id is looked up in _Markers by that key
    ''' before both are removed.
    ''' </summary>
    Private Sub RemoveMarker()
        If ToolStripComboBoxMarkers.SelectedItem IsNot Nothing Then
            Dim m As Marker = ToolStripComboBoxMarkers.SelectedItem
            Me.AudioSoundEditor1.DisplayWaveformAnalyzer.VerticalLineRemove(CShort(_Markers(m.Position)))
            _Markers.Remove(m.Position)
            Me.AudioSoundEditor1.DisplayWaveformAnalyzer.Refresh()
            _Modified = True

            GenerateMarkerList()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilt from the SortedList keys, so entries appear in ascending time. The flag covers
    ''' Items.Clear, which can raise SelectedIndexChanged.
    ''' </summary>
    Private Sub GenerateMarkerList()
        _UpdatingMarkerList = True

        ToolStripComboBoxMarkers.Items.Clear()
        Dim nextOne As Integer
        For Each nextOne In _Markers.Keys
            ToolStripComboBoxMarkers.Items.Add(New Marker(nextOne))
        Next

        ' The combo and the remove button are enabled only while at least one marker exists.
        If ToolStripComboBoxMarkers.Items.Count > 0 Then
            ToolStripComboBoxMarkers.Enabled = True
            ToolStripButtonRemoveMarker.Enabled = True
        Else
            ToolStripComboBoxMarkers.Enabled = False
            ToolStripButtonRemoveMarker.Enabled = False
        End If

        _UpdatingMarkerList = False
    End Sub

    ''' <summary>
    ''' Picking a marker sets a zero-length selection at its time. InsertMarker would then find that
    ''' key already present and add nothing.
    ''' </summary>
    Private Sub ToolStripComboBoxMarkers_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripComboBoxMarkers.SelectedIndexChanged
        If _UpdatingMarkerList Then
            Return
        End If
        Dim m As Marker = ToolStripComboBoxMarkers.SelectedItem
        Me.AudioSoundEditor1.DisplayWaveformAnalyzer.SetSelection(True, m.Position, m.Position)
    End Sub

    ''' <summary>
    ''' "No" lets the form close without saving. "Yes" starts a save and cancels this close, so the
    ''' form stays open even if the save dialog is cancelled.
    ''' </summary>
    Private Sub DialogWaveEdit_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If _Modified Then
            Select Case MessageBox.Show("Save modified audio?", Application.ProductName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                Case Windows.Forms.DialogResult.Yes
                    ' The export finishes later, so the form stays open. Once SoundExportDone
                    ' reports success the modified flag is clear and closing no longer asks.
                    Save()
                    e.Cancel = True
                Case Windows.Forms.DialogResult.No
                Case Windows.Forms.DialogResult.Cancel
                    e.Cancel = True
                Case Else
            End Select
        End If
    End Sub

    Private Sub ToolStripButtonClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripButtonClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only Ctrl alone and no modifier trigger actions; the other modifier combinations fall
    ''' through with no effect. The base method is always called afterwards, so the key is never
    ''' marked as handled here.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        'http://www.developer.com/net/cplus/article.php/3083361
        Dim bControl As Boolean = ((keyData And Keys.Control) <> 0)
        Dim bAlt As Boolean = ((keyData And Keys.Alt) <> 0)
        Dim bShift As Boolean = ((keyData And Keys.Shift) <> 0)
        Dim key As Keys = keyData And Keys.KeyCode

        If bControl AndAlso bAlt AndAlso bShift Then
        ElseIf bControl AndAlso bAlt Then
        ElseIf bControl AndAlso bShift Then
        ElseIf bControl Then
            Select Case key
                Case Keys.S
                    Save()
                Case Keys.X
                    ' The click handlers ignore their arguments, so Nothing is passed.
                    ToolStripButtonCut_Click(Nothing, Nothing)
                Case Keys.C
                ' Ctrl+C has no action.
                Case Keys.V
                    ToolStripButtonPaste_Click(Nothing, Nothing)
                Case Keys.Z
                    Undo()
            End Select
        ElseIf bAlt AndAlso bShift Then
        ElseIf bAlt Then
        ElseIf bShift Then
        Else
            Select Case key
                Case Keys.Pause, Keys.P, Keys.MediaPlayPause, Keys.Play, Keys.Space
                    ' The Pause button is enabled only while playing, so it serves as the play
                    ' state for this toggle.
                    If Me.ToolStripButtonPause.Enabled Then
                        Pause()
                    Else
                        Play()
                    End If
                ' Plain S stops playback, while Ctrl+S saves.
                Case Keys.S, Keys.MediaStop
                    StopPlayback()
                Case Keys.Oemplus, Keys.Add
                    ZoomIn()
                Case Keys.OemMinus, Keys.Subtract
                    ZoomOut()
                Case Keys.D0, Keys.NumPad0
                    ZoomFull()
                Case Keys.Insert
                    InsertMarker()
                Case Keys.Delete
                    ' Unlike Cut, this deletes through the player and does not copy to the
                    ' clipboard.
                    _Player.DeleteSelection()
                    _Modified = True
                Case Keys.Enter
                    _Player.PlayFromStart()
            End Select
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' The audio has changed, so playback is stopped and the undo button is updated. On success the
    ''' flag is set before the analysis is queued, so level and normalize actions stay blocked in
    ''' the gap before it runs.
    ''' </summary>
    Private Sub AudioSoundEditor1_SoundEditDone(ByVal sender As Object, ByVal e As AudioSoundEditor.SoundEditDoneEventArgs) Handles AudioSoundEditor1.SoundEditDone
        Log.General.WriteVerbose("AudioSoundEditor1_SoundEditDone")

        _Player.StopPlayer()

        ToolStripButtonUndo.Enabled = AudioSoundEditor1.UndoIsAvailable()

        If e.bResult Then
            _WaveAnalysisActive = True
            Me.BeginInvoke(New MethodInvoker(AddressOf AnalyzeFullSound))
        End If
    End Sub

    ''' <summary>
    ''' The only place _Modified is cleared; a failed export keeps it set and reports the code.
    ''' </summary>
    Private Sub AudioSoundEditor1_SoundExportDone(ByVal sender As Object, ByVal e As AudioSoundEditor.SoundExportDoneEventArgs) Handles AudioSoundEditor1.SoundExportDone
        Log.General.WriteLine("AudioSoundEditor1_SoundExportDone - {0}", e.nResult)
        If e.nResult <> AudioSoundEditor.enumErrorCodes.AUDIOEDITOR_ERROR_OK Then
            MessageBox.Show(String.Format("Export failed - {0}", e.nResult), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            _Modified = False
        End If
    End Sub

    ''' <summary>
    ''' Handles SoundLoadingDone. It starts the same reanalysis as an edit but does not stop the
    ''' player.
    ''' </summary>
    Private Sub AudioSoundRecorder1_RecordingFinalizationDone(ByVal sender As Object, ByVal e As AudioSoundEditor.SoundLoadingDoneEventArgs) Handles AudioSoundEditor1.SoundLoadingDone
        Try
            Log.General.WriteLine("AudioSoundRecorder1_RecordingFinalizationDone")

            If e.bResult Then
                _WaveAnalysisActive = True
                Me.BeginInvoke(New MethodInvoker(AddressOf AnalyzeFullSound))
            End If
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Queued through BeginInvoke, so it runs on the UI thread after the event handler has
    ''' returned. The progress dialog is also queued and opens only after this method returns. If
    ''' starting the analysis fails, CloseProgress is queued after ShowProgress; it therefore runs
    ''' inside that dialog's modal loop and disposes it.
    ''' </summary>
    Private Sub AnalyzeFullSound()
        Try
            Log.General.WriteVerbose("AnalyzeFullSound")

            Dim waveformAnalyzerSettings As New AudioSoundEditor.WAVEFORM_ANALYZER_SETTINGS()
            CheckEditorError(AudioSoundEditor1.DisplayWaveformAnalyzer.GetGraphicalSettings(waveformAnalyzerSettings), "DisplayWaveformAnalyzer.GetGraphicalSettings")
            ' Best resolution is set here and not in Load; every reanalysis reapplies it.
            waveformAnalyzerSettings.nResolution = AudioSoundEditor.enumAnalyzerResolutions.AE_ANALYZER_RESOLUTION_BEST
            CheckEditorError(AudioSoundEditor1.DisplayWaveformAnalyzer.SetGraphicalSettings(waveformAnalyzerSettings), "DisplayWaveformAnalyzer.SetGraphicalSettings")

            Me.BeginInvoke(New ShowProgressDelegate(AddressOf ShowProgress), New Object() {"Creating waveform", True})

            CheckEditorError(AudioSoundEditor1.DisplayWaveformAnalyzer.AnalyzeFullSound(), "DisplayWaveformAnalyzer.AnalyzeFullSound")
        Catch ex As Exception
            _WaveAnalysisActive = False
            Me.BeginInvoke(New MethodInvoker(AddressOf CloseProgress))
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Export progress is shown without percentages.
    ''' </summary>
    Private Sub AudioSoundRecorder1_SoundExportStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles AudioSoundEditor1.SoundExportStarted
        Me.BeginInvoke(New ShowProgressDelegate(AddressOf ShowProgress), New Object() {"Exporting", False})
    End Sub

    Private Sub AudioSoundEditor1_WaveAnalysisStart(ByVal sender As Object, ByVal e As System.EventArgs) Handles AudioSoundEditor1.WaveAnalysisStart
        Log.General.WriteVerbose("AudioSoundEditor1_WaveAnalysisStart")
        _WaveAnalysisActive = True
    End Sub

    ''' <summary>
    ''' Zoom Full and Zoom Out are disabled only when the full sound is visible, from 0 to
    ''' GetSoundDuration; any other range enables both.
    ''' </summary>
    Private Sub AudioSoundEditor1_WaveAnalyzerDisplayRangeChange(ByVal sender As Object, ByVal e As AudioSoundEditor.WaveAnalyzerDisplayRangeChangeEventArgs) Handles AudioSoundEditor1.WaveAnalyzerDisplayRangeChange
        Try
            Log.General.WriteVerbose("AudioSoundEditor1_WaveAnalyzerDisplayRangeChange")
            If e.nBeginPosInMs = 0 AndAlso _
                e.nEndPosInMs = Me.AudioSoundEditor1.GetSoundDuration Then
                ToolStripButtonZoomFull.Enabled = False
                ToolStripButtonZoomOut.Enabled = False
            Else
                ToolStripButtonZoomFull.Enabled = True
                ToolStripButtonZoomOut.Enabled = True
            End If
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a WAV file chosen by the user, showing a loading progress dialog first.
    ''' </summary>
    Private Sub ToolStripButtonOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim openFileDialog As New OpenFileDialog()
            openFileDialog.InitialDirectory = _InitialDirectory
            openFileDialog.FileName = _DefaultFileName
            openFileDialog.DefaultExt = "wav"
            openFileDialog.Filter = "WAV files (*.wav)|*.wav"
            If openFileDialog.ShowDialog(Me) = DialogResult.OK Then
                Me.BeginInvoke(New ShowProgressDelegate(AddressOf ShowProgress), New Object() {"Loading audio", False})
                CheckEditorError(AudioSoundEditor1.LoadSound(openFileDialog.FileName), "AudioSoundEditor1.LoadSound")
            End If
        Catch ex As Exception
            Log.General.WriteError(ex.Message)
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ToolStripMenuItemLevelDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemLevelDown.Click
        ChangeLevel(AudioSoundEditor.enumChannels.AE_CHANNEL_ALL, -2)
    End Sub

    Private Sub ToolStripMenuItemMuteLevel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemMuteLevel.Click
        ChangeLevel(AudioSoundEditor.enumChannels.AE_CHANNEL_ALL, -100)
    End Sub

    Private Sub ToolStripMenuItemLevelUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemLevelUp.Click
        ChangeLevel(AudioSoundEditor.enumChannels.AE_CHANNEL_ALL, 2)
    End Sub

    ''' <summary>
    ''' The change is a flat volume step in percent: ±2 for level up or down and -100 for mute. With
    ''' a non-empty selection, such as 1000–3000, only that range changes and the selection is saved
    ''' for restoring. Otherwise the whole sound from 0 to GetSoundDuration changes. Nothing happens
    ''' while an analysis is pending.
    ''' </summary>
    Private Sub ChangeLevel(ByVal channels As AudioSoundEditor.enumChannels, ByVal change As Single)
        If _WaveAnalysisActive Then Return

        Dim selectionAvailable As Boolean = False
        Dim selectionStart As Integer = 0
        Dim selectionEnd As Integer = 0
        AudioSoundEditor1.DisplayWaveformAnalyzer.GetSelection(selectionAvailable, selectionStart, selectionEnd)
        If selectionAvailable AndAlso selectionStart <> selectionEnd Then
            _CurrentSelectionAvailable = selectionAvailable
            _CurrentBeginSelectionInMs = selectionStart
            _CurrentEndSelectionInMs = selectionEnd
            AudioSoundEditor1.Effects.VolumeFlatApply(selectionStart, selectionEnd, channels, change, AudioSoundEditor.enumVolumeScales.AE_SCALE_PERCENT)
        Else
            AudioSoundEditor1.Effects.VolumeFlatApply(0, AudioSoundEditor1.GetSoundDuration, channels, change, AudioSoundEditor.enumVolumeScales.AE_SCALE_PERCENT)
        End If
    End Sub

    Private Sub ToolStripMenuItemPresenterLevelUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemPresenterLevelUp.Click
        ChangeLevel(AudioSoundEditor.enumChannels.AE_CHANNEL_PRESENTER, 2)
    End Sub

    Private Sub ToolStripMenuItemPresenterMute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemPresenterMute.Click
        ChangeLevel(AudioSoundEditor.enumChannels.AE_CHANNEL_PRESENTER, -100)
    End Sub

    Private Sub ToolStripMenuItemPresenterLevelDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemPresenterLevelDown.Click
        ChangeLevel(AudioSoundEditor.enumChannels.AE_CHANNEL_PRESENTER, -2)
    End Sub

    Private Sub ToolStripMenuItemCallerLevelDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemCallerLevelDown.Click
        ChangeLevel(AudioSoundEditor.enumChannels.AE_CHANNEL_PHONE, -2)
    End Sub

    Private Sub ToolStripMenuItemCallerMute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemCallerMute.Click
        ChangeLevel(AudioSoundEditor.enumChannels.AE_CHANNEL_PHONE, -100)
    End Sub

    Private Sub ToolStripMenuItemCallerLevelUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemCallerLevelUp.Click
        ChangeLevel(AudioSoundEditor.enumChannels.AE_CHANNEL_PHONE, 2)
    End Sub

    ''' <summary>
    ''' Same end state as SoundStopped: the playback line is hidden and only Play stays enabled.
    ''' </summary>
    Private Sub _Player_SoundDone(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Player.SoundDone
        AudioSoundEditor1.DisplayWaveformAnalyzer.VerticalLineShow(CShort(0), False)
        ToolStripButtonStopPlaying.Enabled = False
        ToolStripButtonPlay.Enabled = True
        ToolStripButtonPause.Enabled = False
    End Sub

    Private Sub _Player_SoundPaused(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Player.SoundPaused
        ToolStripButtonStopPlaying.Enabled = True
        ToolStripButtonPlay.Enabled = True
        ToolStripButtonPause.Enabled = False
    End Sub

    Private Sub _Player_SoundPlaying(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Player.SoundPlaying
        AudioSoundEditor1.DisplayWaveformAnalyzer.VerticalLineShow(CShort(0), True)
        ToolStripButtonStopPlaying.Enabled = True
        ToolStripButtonPlay.Enabled = False
        ToolStripButtonPause.Enabled = True
    End Sub

    Private Sub _Player_SoundStopped(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Player.SoundStopped
        AudioSoundEditor1.DisplayWaveformAnalyzer.VerticalLineShow(CShort(0), False)
        ToolStripButtonStopPlaying.Enabled = False
        ToolStripButtonPlay.Enabled = True
        ToolStripButtonPause.Enabled = False
    End Sub

    ''' <summary>
    ''' Follows ChangeLevel's rules for the pending-analysis guard, the selection and the fallback
    ''' to the whole sound, but applies peak normalization instead.
    ''' </summary>
    Private Sub ToolStripMenuItemNormalize_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemNormalize.Click
        If _WaveAnalysisActive Then Return

        Dim selectionAvailable As Boolean = False
        Dim selectionStart As Integer = 0
        Dim selectionEnd As Integer = 0
        AudioSoundEditor1.DisplayWaveformAnalyzer.GetSelection(selectionAvailable, selectionStart, selectionEnd)
        If selectionAvailable AndAlso selectionStart <> selectionEnd Then
            _CurrentSelectionAvailable = selectionAvailable
            _CurrentBeginSelectionInMs = selectionStart
            _CurrentEndSelectionInMs = selectionEnd
            CheckEditorError(AudioSoundEditor1.Effects.NormalizationToPeakApply(selectionStart, selectionEnd), "NormalizationToPeakApply selection")
        Else
            CheckEditorError(AudioSoundEditor1.Effects.NormalizationToPeakApply(0, AudioSoundEditor1.GetSoundDuration), "NormalizationToPeakApply")
        End If
    End Sub

    Private Sub AudioSoundEditor1_WaveAnalysisDone(ByVal sender As Object, ByVal e As AudioSoundEditor.WaveAnalysisDoneEventArgs) Handles AudioSoundEditor1.WaveAnalysisDone
        Try
            Log.General.WriteVerbose("AudioSoundEditor1_WaveAnalysisDone")

            ' Resets the view to the whole sound after each analysis.
            CheckEditorError(AudioSoundEditor1.DisplayWaveformAnalyzer.SetDisplayRange(0, -1), "DisplayWaveformAnalyzer.SetDisplayRange")

            ' Level changes and normalize return early while this flag is set. It is set when an
            ' edit or load finishes and when analysis starts, and it is cleared here or when the
            ' analysis fails to start.
            _WaveAnalysisActive = False

            'Disable normalize if no peak has been found
            ToolStripMenuItemNormalize.Enabled = Not (e.nMaxPeakLeft <= 0 OrElse e.nMaxPeakRight <= 0)
            Log.General.WriteVerbose("Left peak-{0}, right peak-{1}, ToolStripMenuItemNormalize menu is {2}", e.nMaxPeakLeft, e.nMaxPeakRight, ToolStripMenuItemNormalize.Enabled)


            ' Restores the selection saved before the effect, such as 1000–3000 after a level
            ' change. When nothing was saved, the call passes False, 0, 0 and the selection is
            ' cleared; the fields are then reset so later analyses do not reuse them.
            AudioSoundEditor1.DisplayWaveformAnalyzer.SetSelection(_CurrentSelectionAvailable, _CurrentBeginSelectionInMs, _CurrentEndSelectionInMs)
            _CurrentSelectionAvailable = False
            _CurrentBeginSelectionInMs = 0
            _CurrentEndSelectionInMs = 0
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Any loading, including the file loaded in Load, opens a progress dialog without percentages.
    ''' </summary>
    Private Sub AudioSoundEditor1_SoundLoadingStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles AudioSoundEditor1.SoundLoadingStarted
        Me.BeginInvoke(New ShowProgressDelegate(AddressOf ShowProgress), New Object() {"Loading audio", False})
    End Sub
#End Region

    ''' <summary>
    ''' Combo item for one marker. Its Position is the key into _Markers, and ToString supplies the
    ''' text shown in the combo.
    ''' </summary>
    Private Class Marker
        Private _Position As Integer
        Public Sub New(ByVal position As Integer)
            _Position = position
        End Sub

        Public Property Position() As Integer
            Get
                Return _Position
            End Get
            Set(ByVal value As Integer)
                _Position = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' Adds the milliseconds to today's midnight, so the time of day can be formatted as
            ' minutes, seconds and hundredths; 83450 ms shows as "01:23.45".
            Dim pos = Today.AddMilliseconds(Position)
            Return String.Format("{0:mm:ss.ff}", pos)
        End Function
    End Class

End Class
