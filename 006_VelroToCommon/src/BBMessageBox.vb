''' <summary>
''' Shows a modal dialog that mirrors the standard message box. Each shared Show overload builds an
''' instance, fills the buttons with SetButtons, sizes the form with AutoSizeBox, centres it on the
''' screen, shows it modally and returns the DialogResult of the button that closed it. Button3,
''' Button2 and Button1 are filled from right to left, so Button3 on the right always gets a label
''' and unused buttons on the left are hidden. The constructor stores an icon that OnPaint draws
''' beside the message. A click handler also records in DialogBoxResult which of the three buttons
''' was pressed.
''' </summary>
Public Class BBMessageBox

    ''' <summary>
    ''' Icon drawn by OnPaint. Nothing means no icon is painted, and the constructor then moves the
    ''' label left to sideMargin.
    ''' </summary>
    Private myIcon As System.Drawing.Icon
    Private _DialogBoxResult As DialogBoxResult


    ''' <summary>
    ''' Vertical gap that is added twice to the height sum in AutoSizeBox.
    ''' </summary>
    Const TopMargin As Integer = 10
    ''' <summary>
    ''' Left edge of the painted icon, or of the label when there is no icon, and also the right
    ''' padding that AutoSizeBox adds.
    ''' </summary>
    Const sideMargin As Integer = 16
    ''' <summary>
    ''' OnPaint draws the icon this many pixels above the label's top edge.
    ''' </summary>
    Const ButtonMargin As Integer = 5


    ''' <summary>
    ''' MessageBoxIcon.None maps to Nothing in GetIcon, so this box has no icon.
    ''' </summary>
    Public Sub New(ByVal text As String, ByVal title As String)
        Me.New(text, title, MessageBoxIcon.None)
    End Sub
    Public Sub New(ByVal text As String, ByVal title As String, ByVal icon As MessageBoxIcon)
        Me.New(text, title, GetIcon(icon))
    End Sub
    ''' <summary>
    ''' InitializeComponent must run before the label is touched, because it creates the designer
    ''' controls. With no icon, the label shifts left into the space the icon would have used.
    ''' </summary>
    Public Sub New(ByVal text As String, ByVal title As String, ByVal icon As System.Drawing.Icon)
        InitializeComponent()
        LabelMessage.Text = text
        Me.Text = title
        myIcon = icon
        If myIcon Is Nothing Then LabelMessage.Left = sideMargin
    End Sub

    ''' <summary>
    ''' The title is empty and only an OK button is shown, on the right.
    ''' </summary>
    Public Shared Shadows Function Show(ByVal text As String) As System.Windows.Forms.DialogResult
        Dim message As New BBMessageBox(text, String.Empty)
        message.SetButtons(MessageBoxButtons.OK)
        message.AutoSizeBox()
        message.StartPosition = FormStartPosition.CenterScreen
        message.ShowDialog()
        Return message.DialogResult
    End Function
    Public Shared Shadows Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon) As System.Windows.Forms.DialogResult
        Dim message As New BBMessageBox(text, caption, icon)
        message.SetButtons(buttons)
        message.AutoSizeBox()
        message.StartPosition = FormStartPosition.CenterScreen
        message.ShowDialog()
        Return message.DialogResult
    End Function
    ''' <summary>
    ''' The owner only parents the modal dialog. StartPosition is still CenterScreen, so the box is
    ''' centred on the screen and not over the owner.
    ''' </summary>
    Public Shared Shadows Function Show(ByVal owner As System.Windows.Forms.IWin32Window, ByVal text As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon) As System.Windows.Forms.DialogResult
        Dim message As New BBMessageBox(text, caption, icon)
        message.SetButtons(buttons)
        message.AutoSizeBox()
        message.StartPosition = FormStartPosition.CenterScreen
        message.ShowDialog(owner)
        Return message.DialogResult
    End Function
    Public Shared Shadows Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton, ByVal options As System.Windows.Forms.MessageBoxOptions) As System.Windows.Forms.DialogResult
        Dim message As New BBMessageBox(text, caption, icon)
        message.SetButtons(buttons, defaultButton)
        message.AutoSizeBox()
        message.StartPosition = FormStartPosition.CenterScreen
        message.ShowDialog()
        Return message.DialogResult
    End Function
    Public Shared Shadows Function Show(ByVal owner As System.Windows.Forms.Form, ByVal text As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult
        Dim message As New BBMessageBox(text, caption, icon)
        message.SetButtons(buttons, defaultButton)
        message.AutoSizeBox()
        message.StartPosition = FormStartPosition.CenterScreen
        message.ShowDialog(owner)
        Return message.DialogResult
    End Function
    Public Shared Shadows Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As System.Windows.Forms.MessageBoxIcon, ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult
        Dim message As New BBMessageBox(text, caption, icon)
        message.SetButtons(buttons, defaultButton)
        message.AutoSizeBox()
        message.StartPosition = FormStartPosition.CenterScreen
        message.ShowDialog()
        Return message.DialogResult
    End Function

    ''' <summary>
    ''' Fills the buttons first, then gives TabIndex 0 to the button in the default position.
    ''' Three-button sets use all buttons, so Button1 is the leftmost. Two-button sets show only
    ''' Button2 and Button3, so MessageBoxDefaultButton.Button1 maps to Button2. For example, YesNo
    ''' with Button2 gives TabIndex 0 to Button3, which shows "No". OK has no case, so its single
    ''' button keeps its designer tab order.
    ''' </summary>
    Public Sub SetButtons(ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton)
        SetButtons(buttons)

        Select Case buttons
            Case System.Windows.Forms.MessageBoxButtons.YesNoCancel, MessageBoxButtons.AbortRetryIgnore
                Select Case defaultButton
                    Case MessageBoxDefaultButton.Button1
                        Button1.TabIndex = 0
                    Case MessageBoxDefaultButton.Button2
                        Button2.TabIndex = 0
                    Case MessageBoxDefaultButton.Button3
                        Button3.TabIndex = 0
                End Select
            Case MessageBoxButtons.YesNo, MessageBoxButtons.OKCancel, MessageBoxButtons.RetryCancel
                Select Case defaultButton
                    Case MessageBoxDefaultButton.Button1
                        Button2.TabIndex = 0
                    Case MessageBoxDefaultButton.Button2
                        Button3.TabIndex = 0
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Texts are listed from right to left: index 0 goes on Button3. For example, YesNoCancel puts
    ''' Cancel on Button3, No on Button2 and Yes on Button1. Any value not listed falls back to a
    ''' single OK.
    ''' </summary>
    Public Sub SetButtons(ByVal buttons As System.Windows.Forms.MessageBoxButtons)
        Dim buttonTexts() As String
        Select Case buttons
            Case MessageBoxButtons.AbortRetryIgnore
                ReDim buttonTexts(3)
                buttonTexts = {"Ignore", "Retry", "Abort"}
            Case MessageBoxButtons.OKCancel
                ReDim buttonTexts(2)
                buttonTexts = {"Cancel", "OK"}
            Case MessageBoxButtons.RetryCancel
                ReDim buttonTexts(2)
                buttonTexts = {"Cancel", "Retry"}
            Case MessageBoxButtons.YesNo
                ReDim buttonTexts(2)
                buttonTexts = {"No", "Yes"}
            Case MessageBoxButtons.YesNoCancel
                ReDim buttonTexts(3)
                buttonTexts = {"Cancel", "No", "Yes"}
            Case Else 'MessageBoxButtons.OK
                ReDim buttonTexts(1)
                buttonTexts = {"OK"}
        End Select
        ' Button3 always takes the first text. A button that gets no text is hidden, so a single
        ' text leaves only the rightmost button.
        Select Case buttonTexts.Length
            Case 1
                Button3.Text = buttonTexts(0)
                Button2.Visible = False
                Button1.Visible = False
            Case 2
                Button3.Text = buttonTexts(0)
                Button2.Text = buttonTexts(1)
                Button1.Visible = False
            Case 3
                Button3.Text = buttonTexts(0)
                Button2.Text = buttonTexts(1)
                Button1.Text = buttonTexts(2)
        End Select
        ' Gives each labelled button the DialogResult that matches its text. A button with a
        ' DialogResult closes the modal form with that result when clicked, and Show returns that
        ' result.
        For i As Integer = 0 To buttonTexts.Length - 1
            Dim b As Button
            b = New Button()
            If buttonTexts.Length = 3 Then
                If i = 0 Then b = Button3
                If i = 1 Then b = Button2
                If i = 2 Then b = Button1
            ElseIf buttonTexts.Length = 2 Then
                If i = 0 Then b = Button3
                If i = 1 Then b = Button2
            Else 'buttonTexts.Length = 1
                b = Button3 'only one button (OK assumed) but it is located on right side 
            End If
            Select Case buttonTexts(i)
                Case "Yes"
                    b.DialogResult = Windows.Forms.DialogResult.Yes
                Case "No"
                    b.DialogResult = Windows.Forms.DialogResult.No
                Case "Abort"
                    b.DialogResult = Windows.Forms.DialogResult.Abort
                Case "Cancel"
                    b.DialogResult = Windows.Forms.DialogResult.Cancel
                Case "Ignore"
                    b.DialogResult = Windows.Forms.DialogResult.Ignore
                Case "None"
                    b.DialogResult = Windows.Forms.DialogResult.None
                Case "OK"
                    b.DialogResult = Windows.Forms.DialogResult.OK
                Case "Retry"
                    b.DialogResult = Windows.Forms.DialogResult.Retry
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Sets up one button's text, visibility, result and tab order in one call, and returns the
    ''' button's width.
    ''' </summary>
    Private Shared Function SetButton(ByVal button As Button, ByVal text As String, ByVal tab As Integer, ByVal dr As DialogResult) As Integer
        button.Text = text
        button.Visible = True
        button.DialogResult = dr
        button.TabIndex = tab
        Return button.Size.Width
    End Function

    ''' <summary>
    ''' Reads the label's current size, so it must run after the constructor has set the message
    ''' text.
    ''' </summary>
    Private Sub AutoSizeBox()
        ' Outer height is the label's bottom edge plus the panel, one button's height and two
        ' TopMargin gaps. The next line then changes only the width and keeps the client height
        ' this produced.
        Me.Height = LabelMessage.Height + LabelMessage.Top + Panel1.Height + TopMargin + Button2.Height + TopMargin
        ' The label's size limits keep its width between 305 and 1000. The inside width is the
        ' label's right edge or the three right-anchored buttons' span, whichever is wider, plus
        ' the side margin: 305 + 65 + 16 = 386 with an icon, 355 + 16 = 371 without one.
        Me.ClientSize = New Size(Math.Max(LabelMessage.Right, Panel1.Width - Button1.Left) + sideMargin, Me.ClientSize.Height)
    End Sub

    ''' <summary>
    ''' Any value not listed, including None, returns Nothing, which the constructor treats as no
    ''' icon.
    ''' </summary>
    Private Shared Function GetIcon(ByVal icon As MessageBoxIcon) As System.Drawing.Icon
        Select Case icon
            Case MessageBoxIcon.Asterisk 'MessageBoxIcon.Information
                Return System.Drawing.SystemIcons.Asterisk
            Case MessageBoxIcon.Stop 'MessageBoxIcon.Error MessageBoxIcon.Hand
                Return System.Drawing.SystemIcons.Error
            Case MessageBoxIcon.Exclamation 'MessageBoxIcon.Warning
                Return System.Drawing.SystemIcons.Exclamation
            Case MessageBoxIcon.Question
                Return System.Drawing.SystemIcons.Question
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Paints the icon at its natural size, at x = sideMargin and 5 pixels above the label's top.
    ''' It does this before calling the base handler, so Paint subscribers draw after it.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Not myIcon Is Nothing Then
            Dim iconTop As Double = TopMargin + LabelMessage.Height / 2 - myIcon.Width
            e.Graphics.DrawIconUnstretched(myIcon, New Rectangle(sideMargin, LabelMessage.Top - ButtonMargin, myIcon.Width, myIcon.Height))
        End If
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Tells which physical button was clicked last, separately from the form's DialogResult.
    ''' Before any click it holds the enum's default value.
    ''' </summary>
    Friend ReadOnly Property DialogBoxResult() As DialogBoxResult
        Get
            Return _DialogBoxResult
        End Get
    End Property

    ''' <summary>
    ''' Button1, Button2 and Button3 record Notification, Confirmation and Warning. The form is
    ''' closed explicitly only when the clicked button has no DialogResult; otherwise the result it
    ''' carries closes the modal form.
    ''' </summary>
    Private Sub btnHandler(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click, Button2.Click, Button3.Click
        If sender Is Button1 Then _DialogBoxResult = DialogBoxResult.Notification
        If sender Is Button2 Then _DialogBoxResult = DialogBoxResult.Confirmation
        If sender Is Button3 Then _DialogBoxResult = DialogBoxResult.Warning
        If DirectCast(sender, Button).DialogResult = Windows.Forms.DialogResult.None Then Me.Close()
    End Sub

End Class
