<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogWaveEdit
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.ToolStripDropDownButtonDevice = New System.Windows.Forms.ToolStripDropDownButton
        Me.ToolStripButtonPlay = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonPause = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonStopPlaying = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonZoomFull = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonZoomOut = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonZoomIn = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonSave = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonCut = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonPaste = New System.Windows.Forms.ToolStripButton
        Me.ToolStripDropDownButtonLeft = New System.Windows.Forms.ToolStripDropDownButton
        Me.ToolStripMenuItemNormalize = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripMenuItemLevelDown = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemMuteLevel = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemLevelUp = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripMenuItemPresenterLevelDown = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemPresenterMute = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemPresenterLevelUp = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripMenuItemCallerLevelDown = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemCallerMute = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemCallerLevelUp = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripButtonInsertMarker = New System.Windows.Forms.ToolStripButton
        Me.ToolStripComboBoxMarkers = New System.Windows.Forms.ToolStripComboBox
        Me.ToolStripButtonRemoveMarker = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripButtonUndo = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonClose = New System.Windows.Forms.ToolStripButton
        Me.LabelPlayback = New System.Windows.Forms.Label
        Me.AudioSoundEditor1 = New AudioSoundEditor.AudioSoundEditor
        Me.PictureBoxWav = New System.Windows.Forms.PictureBox
        Dim ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStrip1.SuspendLayout()
        CType(Me.PictureBoxWav, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolStripSeparator2
        '
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New System.Drawing.Size(6, 54)
        '
        'ToolStrip1
        '
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripDropDownButtonDevice, Me.ToolStripButtonPlay, Me.ToolStripButtonPause, Me.ToolStripButtonStopPlaying, Me.ToolStripButtonZoomFull, Me.ToolStripButtonZoomOut, Me.ToolStripButtonZoomIn, ToolStripSeparator2, Me.ToolStripButtonSave, Me.ToolStripButtonCut, Me.ToolStripButtonPaste, Me.ToolStripDropDownButtonLeft, Me.ToolStripSeparator4, Me.ToolStripButtonInsertMarker, Me.ToolStripComboBoxMarkers, Me.ToolStripButtonRemoveMarker, Me.ToolStripSeparator3, Me.ToolStripButtonUndo, Me.ToolStripButtonClose})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(852, 54)
        Me.ToolStrip1.TabIndex = 2
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripDropDownButtonDevice
        '
        Me.ToolStripDropDownButtonDevice.Image = My.Resources.Resources.loudspeaker
        Me.ToolStripDropDownButtonDevice.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripDropDownButtonDevice.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButtonDevice.Name = "ToolStripDropDownButtonDevice"
        Me.ToolStripDropDownButtonDevice.Size = New System.Drawing.Size(67, 51)
        Me.ToolStripDropDownButtonDevice.Text = "Playback"
        Me.ToolStripDropDownButtonDevice.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ToolStripButtonPlay
        '
        Me.ToolStripButtonPlay.Image = My.Resources.Resources.media_play
        Me.ToolStripButtonPlay.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonPlay.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonPlay.Name = "ToolStripButtonPlay"
        Me.ToolStripButtonPlay.Size = New System.Drawing.Size(33, 51)
        Me.ToolStripButtonPlay.Text = "Play"
        Me.ToolStripButtonPlay.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolStripButtonPlay.ToolTipText = "Play (Space)"
        '
        'ToolStripButtonPause
        '
        Me.ToolStripButtonPause.Enabled = False
        Me.ToolStripButtonPause.Image = My.Resources.Resources.media_pause
        Me.ToolStripButtonPause.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonPause.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonPause.Name = "ToolStripButtonPause"
        Me.ToolStripButtonPause.Size = New System.Drawing.Size(42, 51)
        Me.ToolStripButtonPause.Text = "Pause"
        Me.ToolStripButtonPause.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolStripButtonPause.ToolTipText = "Pause (Space)"
        '
        'ToolStripButtonStopPlaying
        '
        Me.ToolStripButtonStopPlaying.Enabled = False
        Me.ToolStripButtonStopPlaying.Image = My.Resources.Resources.media_stop
        Me.ToolStripButtonStopPlaying.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonStopPlaying.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonStopPlaying.Name = "ToolStripButtonStopPlaying"
        Me.ToolStripButtonStopPlaying.Size = New System.Drawing.Size(35, 51)
        Me.ToolStripButtonStopPlaying.Text = "Stop"
        Me.ToolStripButtonStopPlaying.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolStripButtonStopPlaying.ToolTipText = "Stop (s)"
        '
        'ToolStripButtonZoomFull
        '
        Me.ToolStripButtonZoomFull.Enabled = False
        Me.ToolStripButtonZoomFull.Image = My.Resources.Resources.view_1_1
        Me.ToolStripButtonZoomFull.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonZoomFull.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonZoomFull.Name = "ToolStripButtonZoomFull"
        Me.ToolStripButtonZoomFull.Size = New System.Drawing.Size(30, 51)
        Me.ToolStripButtonZoomFull.Text = "Full"
        Me.ToolStripButtonZoomFull.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolStripButtonZoomFull.ToolTipText = "Full (0)"
        '
        'ToolStripButtonZoomOut
        '
        Me.ToolStripButtonZoomOut.Enabled = False
        Me.ToolStripButtonZoomOut.Image = My.Resources.Resources.zoom_out
        Me.ToolStripButtonZoomOut.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonZoomOut.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonZoomOut.Name = "ToolStripButtonZoomOut"
        Me.ToolStripButtonZoomOut.Size = New System.Drawing.Size(64, 51)
        Me.ToolStripButtonZoomOut.Text = "Zoom out"
        Me.ToolStripButtonZoomOut.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolStripButtonZoomOut.ToolTipText = "Zoom out (-)"
        '
        'ToolStripButtonZoomIn
        '
        Me.ToolStripButtonZoomIn.Image = My.Resources.Resources.zoom_in
        Me.ToolStripButtonZoomIn.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonZoomIn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonZoomIn.Name = "ToolStripButtonZoomIn"
        Me.ToolStripButtonZoomIn.Size = New System.Drawing.Size(56, 51)
        Me.ToolStripButtonZoomIn.Text = "Zoom in"
        Me.ToolStripButtonZoomIn.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolStripButtonZoomIn.ToolTipText = "Zoom in (+)"
        '
        'ToolStripButtonSave
        '
        Me.ToolStripButtonSave.Image = My.Resources.Resources.save_as
        Me.ToolStripButtonSave.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonSave.Name = "ToolStripButtonSave"
        Me.ToolStripButtonSave.Size = New System.Drawing.Size(44, 51)
        Me.ToolStripButtonSave.Text = "Save..."
        Me.ToolStripButtonSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolStripButtonSave.ToolTipText = "Save... (Ctrl-S)"
        '
        'ToolStripButtonCut
        '
        Me.ToolStripButtonCut.Image = My.Resources.Resources.clipboard_delete
        Me.ToolStripButtonCut.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonCut.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonCut.Name = "ToolStripButtonCut"
        Me.ToolStripButtonCut.Size = New System.Drawing.Size(30, 51)
        Me.ToolStripButtonCut.Text = "Cut"
        Me.ToolStripButtonCut.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ToolStripButtonPaste
        '
        Me.ToolStripButtonPaste.Image = My.Resources.Resources.clipboard_add
        Me.ToolStripButtonPaste.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonPaste.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonPaste.Name = "ToolStripButtonPaste"
        Me.ToolStripButtonPaste.Size = New System.Drawing.Size(39, 51)
        Me.ToolStripButtonPaste.Text = "Paste"
        Me.ToolStripButtonPaste.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ToolStripDropDownButtonLeft
        '
        Me.ToolStripDropDownButtonLeft.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemNormalize, Me.ToolStripSeparator6, Me.ToolStripMenuItemLevelDown, Me.ToolStripMenuItemMuteLevel, Me.ToolStripMenuItemLevelUp, Me.ToolStripSeparator5, Me.ToolStripMenuItemPresenterLevelDown, Me.ToolStripMenuItemPresenterMute, Me.ToolStripMenuItemPresenterLevelUp, Me.ToolStripSeparator1, Me.ToolStripMenuItemCallerLevelDown, Me.ToolStripMenuItemCallerMute, Me.ToolStripMenuItemCallerLevelUp})
        Me.ToolStripDropDownButtonLeft.Image = My.Resources.Resources.oszillograph1
        Me.ToolStripDropDownButtonLeft.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripDropDownButtonLeft.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButtonLeft.Name = "ToolStripDropDownButtonLeft"
        Me.ToolStripDropDownButtonLeft.Size = New System.Drawing.Size(52, 51)
        Me.ToolStripDropDownButtonLeft.Text = "Levels"
        Me.ToolStripDropDownButtonLeft.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ToolStripMenuItemNormalize
        '
        Me.ToolStripMenuItemNormalize.Name = "ToolStripMenuItemNormalize"
        Me.ToolStripMenuItemNormalize.Size = New System.Drawing.Size(213, 22)
        Me.ToolStripMenuItemNormalize.Text = "&Normalize"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(210, 6)
        '
        'ToolStripMenuItemLevelDown
        '
        Me.ToolStripMenuItemLevelDown.Name = "ToolStripMenuItemLevelDown"
        Me.ToolStripMenuItemLevelDown.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Down), System.Windows.Forms.Keys)
        Me.ToolStripMenuItemLevelDown.Size = New System.Drawing.Size(213, 22)
        Me.ToolStripMenuItemLevelDown.Text = "Decrease level"
        '
        'ToolStripMenuItemMuteLevel
        '
        Me.ToolStripMenuItemMuteLevel.Name = "ToolStripMenuItemMuteLevel"
        Me.ToolStripMenuItemMuteLevel.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Left), System.Windows.Forms.Keys)
        Me.ToolStripMenuItemMuteLevel.Size = New System.Drawing.Size(213, 22)
        Me.ToolStripMenuItemMuteLevel.Text = "Mute"
        '
        'ToolStripMenuItemLevelUp
        '
        Me.ToolStripMenuItemLevelUp.Name = "ToolStripMenuItemLevelUp"
        Me.ToolStripMenuItemLevelUp.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Up), System.Windows.Forms.Keys)
        Me.ToolStripMenuItemLevelUp.Size = New System.Drawing.Size(213, 22)
        Me.ToolStripMenuItemLevelUp.Text = "Increase level"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(210, 6)
        '
        'ToolStripMenuItemPresenterLevelDown
        '
        Me.ToolStripMenuItemPresenterLevelDown.Name = "ToolStripMenuItemPresenterLevelDown"
        Me.ToolStripMenuItemPresenterLevelDown.Size = New System.Drawing.Size(213, 22)
        Me.ToolStripMenuItemPresenterLevelDown.Text = "Decrease presenter level"
        '
        'ToolStripMenuItemPresenterMute
        '
        Me.ToolStripMenuItemPresenterMute.Name = "ToolStripMenuItemPresenterMute"
        Me.ToolStripMenuItemPresenterMute.Size = New System.Drawing.Size(213, 22)
        Me.ToolStripMenuItemPresenterMute.Text = "Mute presenter"
        '
        'ToolStripMenuItemPresenterLevelUp
        '
        Me.ToolStripMenuItemPresenterLevelUp.Name = "ToolStripMenuItemPresenterLevelUp"
        Me.ToolStripMenuItemPresenterLevelUp.Size = New System.Drawing.Size(213, 22)
        Me.ToolStripMenuItemPresenterLevelUp.Text = "Increase presenter level"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(210, 6)
        '
        'ToolStripMenuItemCallerLevelDown
        '
        Me.ToolStripMenuItemCallerLevelDown.Name = "ToolStripMenuItemCallerLevelDown"
        Me.ToolStripMenuItemCallerLevelDown.Size = New System.Drawing.Size(213, 22)
        Me.ToolStripMenuItemCallerLevelDown.Text = "Decrease caller level"
        '
        'ToolStripMenuItemCallerMute
        '
        Me.ToolStripMenuItemCallerMute.Name = "ToolStripMenuItemCallerMute"
        Me.ToolStripMenuItemCallerMute.Size = New System.Drawing.Size(213, 22)
        Me.ToolStripMenuItemCallerMute.Text = "Mute caller"
        '
        'ToolStripMenuItemCallerLevelUp
        '
        Me.ToolStripMenuItemCallerLevelUp.Name = "ToolStripMenuItemCallerLevelUp"
        Me.ToolStripMenuItemCallerLevelUp.Size = New System.Drawing.Size(213, 22)
        Me.ToolStripMenuItemCallerLevelUp.Text = "Increase caller level"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 54)
        '
        'ToolStripButtonInsertMarker
        '
        Me.ToolStripButtonInsertMarker.Image = My.Resources.Resources.add
        Me.ToolStripButtonInsertMarker.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonInsertMarker.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonInsertMarker.Name = "ToolStripButtonInsertMarker"
        Me.ToolStripButtonInsertMarker.Size = New System.Drawing.Size(48, 51)
        Me.ToolStripButtonInsertMarker.Text = "Marker"
        Me.ToolStripButtonInsertMarker.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolStripButtonInsertMarker.ToolTipText = "Insert Marker (Insert)"
        '
        'ToolStripComboBoxMarkers
        '
        Me.ToolStripComboBoxMarkers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ToolStripComboBoxMarkers.Enabled = False
        Me.ToolStripComboBoxMarkers.Name = "ToolStripComboBoxMarkers"
        Me.ToolStripComboBoxMarkers.Size = New System.Drawing.Size(120, 54)
        '
        'ToolStripButtonRemoveMarker
        '
        Me.ToolStripButtonRemoveMarker.Enabled = False
        Me.ToolStripButtonRemoveMarker.Image = My.Resources.Resources.delete
        Me.ToolStripButtonRemoveMarker.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonRemoveMarker.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonRemoveMarker.Name = "ToolStripButtonRemoveMarker"
        Me.ToolStripButtonRemoveMarker.Size = New System.Drawing.Size(54, 51)
        Me.ToolStripButtonRemoveMarker.Text = "Remove"
        Me.ToolStripButtonRemoveMarker.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolStripButtonRemoveMarker.ToolTipText = "Remove Marker (Delete)"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 54)
        '
        'ToolStripButtonUndo
        '
        Me.ToolStripButtonUndo.Enabled = False
        Me.ToolStripButtonUndo.Image = My.Resources.Resources.undo
        Me.ToolStripButtonUndo.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonUndo.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonUndo.Name = "ToolStripButtonUndo"
        Me.ToolStripButtonUndo.Size = New System.Drawing.Size(40, 51)
        Me.ToolStripButtonUndo.Text = "Undo"
        Me.ToolStripButtonUndo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolStripButtonUndo.ToolTipText = "Undo (Ctrl-Z)"
        '
        'ToolStripButtonClose
        '
        Me.ToolStripButtonClose.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripButtonClose.Image = My.Resources.Resources.delete2
        Me.ToolStripButtonClose.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonClose.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonClose.Name = "ToolStripButtonClose"
        Me.ToolStripButtonClose.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.ToolStripButtonClose.Size = New System.Drawing.Size(40, 51)
        Me.ToolStripButtonClose.Text = "Close"
        Me.ToolStripButtonClose.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'LabelPlayback
        '
        Me.LabelPlayback.AutoSize = True
        Me.LabelPlayback.Location = New System.Drawing.Point(12, 60)
        Me.LabelPlayback.Name = "LabelPlayback"
        Me.LabelPlayback.Size = New System.Drawing.Size(51, 13)
        Me.LabelPlayback.TabIndex = 3
        Me.LabelPlayback.Text = "Playback"
        '
        'AudioSoundEditor1
        '
        Me.AudioSoundEditor1.Location = New System.Drawing.Point(680, 47)
        Me.AudioSoundEditor1.Name = "AudioSoundEditor1"
        Me.AudioSoundEditor1.Size = New System.Drawing.Size(48, 48)
        Me.AudioSoundEditor1.TabIndex = 10
        '
        'PictureBoxWav
        '
        Me.PictureBoxWav.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBoxWav.BackColor = System.Drawing.Color.Red
        Me.PictureBoxWav.Location = New System.Drawing.Point(12, 88)
        Me.PictureBoxWav.Name = "PictureBoxWav"
        Me.PictureBoxWav.Size = New System.Drawing.Size(818, 468)
        Me.PictureBoxWav.TabIndex = 7
        Me.PictureBoxWav.TabStop = False
        Me.PictureBoxWav.Visible = False
        '
        'DialogWaveEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(852, 568)
        Me.ControlBox = False
        Me.Controls.Add(Me.AudioSoundEditor1)
        Me.Controls.Add(Me.PictureBoxWav)
        Me.Controls.Add(Me.LabelPlayback)
        Me.Controls.Add(Me.ToolStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogWaveEdit"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Edit audio"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        CType(Me.PictureBoxWav, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButtonSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonInsertMarker As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonCut As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonPaste As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonUndo As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripButtonZoomIn As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonZoomOut As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonZoomFull As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripComboBoxMarkers As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripButtonRemoveMarker As System.Windows.Forms.ToolStripButton
    Friend WithEvents LabelPlayback As System.Windows.Forms.Label
    Friend WithEvents PictureBoxWav As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStripDropDownButtonLeft As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripMenuItemPresenterMute As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemCallerMute As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemPresenterLevelUp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemPresenterLevelDown As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItemCallerLevelDown As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemCallerLevelUp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemLevelDown As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemMuteLevel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemLevelUp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Protected WithEvents ToolStripButtonClose As System.Windows.Forms.ToolStripButton
    Protected WithEvents ToolStripButtonPlay As System.Windows.Forms.ToolStripButton
    Protected WithEvents ToolStripButtonStopPlaying As System.Windows.Forms.ToolStripButton
    Protected WithEvents ToolStripButtonPause As System.Windows.Forms.ToolStripButton
    Public WithEvents AudioSoundEditor1 As AudioSoundEditor.AudioSoundEditor
    Protected WithEvents ToolStripDropDownButtonDevice As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripMenuItemNormalize As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
End Class
