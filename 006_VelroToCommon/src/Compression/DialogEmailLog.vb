' Lets the user pick files from one folder and enter a sender, a recipient, a mail server, a
' subject and comments, then hands the chosen full paths and text to a caller-supplied delegate
' that does the sending. The constructor fills the checked list from each file mask, pre-checks
' items by the mask's mode, and fills in the server box and subject. Each edit of the address or
' server fields reruns ValidateForm, which sets error marks and enables OK only when both
' addresses match and a server is given. OK builds the path list and invokes the delegate; if it
' throws, the dialog stays open and shows the message.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net.Mail

Namespace Compression
Public Class DialogEmailLog
#Region "Types"
    ''' <summary>
    ''' Decides which files found by a mask start checked: none leaves them unchecked, all checks
    ''' each one, newest checks only the one with the latest write time.
    ''' </summary>
    Enum fileMaskSelectMode
        none
        all
        newest
    End Enum

    ''' <summary>
    ''' Pairs a search pattern, as used by Directory.GetFiles, with the check mode for the files it
    ''' finds.
    ''' </summary>
    Public Structure fileMask
        Public Sub New(ByVal pattern As String, ByVal mode As fileMaskSelectMode)
            Me.pattern = pattern
            Me.mode = mode
        End Sub

        Public pattern As String
        Public mode As fileMaskSelectMode
    End Structure

    'Callback delegate type
    Public Delegate Sub CompressAndEmailFile(ByVal mailServer As String, ByVal fromAddress As String, ByVal toAddress As String, ByVal subject As String, _
                                             ByVal files As String(), ByVal body As String)

#End Region

#Region "Fields"
    ''' <summary>
    ''' Folder the listed names belong to; OK joins it back onto each checked name to rebuild full
    ''' paths.
    ''' </summary>
    Dim folder As String
    ''' <summary>
    ''' Invoked by OK with the form values; it does the actual work, and anything it throws is shown
    ''' to the user.
    ''' </summary>
    Dim callback As CompressAndEmailFile
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Masks are applied in order, so a file matched by two masks is listed twice. An empty
    ''' defaultSmtpServer leaves the server box as the designer set it.
    ''' </summary>
    Friend Sub New(ByVal folder As String, ByVal fileMasks As fileMask(), ByVal defaultSmtpServer As String, ByVal callback As CompressAndEmailFile)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.folder = folder

        Me.callback = callback

        For Each fileMask As fileMask In fileMasks
            ''Add list of files from log folder
            Dim filenewindex As Integer = -1
            ' These track the latest file for the current mask only; starting from Date.MinValue
            ' makes the first file found the first candidate.
            Dim newest As Date = Date.MinValue
            Dim filearray() As String = System.IO.Directory.GetFiles(folder, fileMask.pattern)
            Dim file As System.IO.FileInfo
            For Each path As String In filearray
                file = New System.IO.FileInfo(path)
                Select Case fileMask.mode
                    Case fileMaskSelectMode.none
                        CheckedListBoxFiles.Items.Add(file.Name)
                    Case fileMaskSelectMode.all
                        CheckedListBoxFiles.Items.Add(file.Name, True)
                    Case fileMaskSelectMode.newest
                        ' The strict comparison keeps the earlier file on a tie. Example: times
                        ' 10:00, 12:00, 11:00 leave filenewindex on the 12:00 file; the 10:00
                        ' candidate was added unchecked and stays so.
                        If file.LastWriteTime > newest Then
                            filenewindex = CheckedListBoxFiles.Items.Add(file.Name)
                            newest = file.LastWriteTime
                        Else
                            CheckedListBoxFiles.Items.Add(file.Name)
                        End If
                    Case Else

                End Select
            Next
            ' Checking after the loop means only one file per newest mask ends up checked; -1
            ' means the mask matched nothing.
            If filenewindex >= 0 Then
                CheckedListBoxFiles.SetItemChecked(filenewindex, True)
            End If
        Next
        ' Inserting at 0 puts the default first in the drop-down; setting Text also raises
        ' TextChanged, which reruns validation.
        If Not String.IsNullOrEmpty(defaultSmtpServer) Then
            ComboBoxMailServer.Items.Insert(0, defaultSmtpServer)
            ComboBoxMailServer.Text = defaultSmtpServer
        End If

        Me.TextBoxSubject.Text = Application.ProductName & " log files"
        Me.TextBoxFrom.Focus()
    End Sub

#End Region

#Region "Event Handlers"


    ''' <summary>
    ''' Validates once on load so the OK button and error marks reflect the pre-filled values before
    ''' the user types.
    ''' </summary>
    Private Sub Dialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ValidateForm()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try
            Dim filelist As New System.Collections.ArrayList
            ' CheckedItems holds the bare names added by the constructor, so each is combined with
            ' folder to give the path the delegate opens.
            For Each file As String In CheckedListBoxFiles.CheckedItems
                filelist.Add(System.IO.Path.Combine(folder, file))
            Next
            ' The delegate runs synchronously on the UI thread; the dialog closes with OK only if
            ' it returns without throwing.
            Me.callback(Me.ComboBoxMailServer.Text, Me.TextBoxFrom.Text, Me.ComboBoxTo.Text, Me.TextBoxSubject.Text, filelist.ToArray(GetType(String)), Me.TextBoxComments.Text)
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As SmtpException
            ' The inner exception's message is appended when there is one, so the underlying cause
            ' is shown too.
            If ex.InnerException IsNot Nothing Then
                MessageBox.Show(ex.Message & " - " & ex.InnerException.Message, "Failed to send", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show(ex.Message, "Failed to send", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Failed to send", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub TextBoxFrom_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxFrom.TextChanged
        ValidateForm()
    End Sub


    Private Sub ComboBoxTo_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxTo.TextChanged
        ValidateForm()
    End Sub


    Private Sub ComboBoxMailServer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxMailServer.TextChanged
        ValidateForm()
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Recomputes every field's error mark on each call, so no stale mark survives a later edit; OK
    ''' is enabled only when all three checks pass.
    ''' </summary>
    Private Sub ValidateForm()

        Dim formOk As Boolean = True
        'Email address check according to http://msdn.microsoft.com/en-us/library/01escwtf.aspx
        'But the best address is here http://www.regular-expressions.info/email.html

        Dim emailChecker As New Regex("\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*")
        ' An empty address fails the match, so OK stays disabled until both addresses are typed.
        Dim fromOk As Boolean = emailChecker.IsMatch(TextBoxFrom.Text)
        If fromOk Then
            ' An empty string clears the error icon for that control.
            ErrorProvider1.SetError(Me.TextBoxFrom, "")
        Else
            ErrorProvider1.SetError(Me.TextBoxFrom, "A valid email address is required")
        End If

        Dim toOk As Boolean = emailChecker.IsMatch(ComboBoxTo.Text)
        If toOk Then
            ErrorProvider1.SetError(Me.ComboBoxTo, "")
        Else
            ErrorProvider1.SetError(Me.ComboBoxTo, "A valid email address is required")
        End If

        Dim serverOk As Boolean = (ComboBoxMailServer.Text.Length > 0)
        If serverOk Then
            ErrorProvider1.SetError(Me.ComboBoxMailServer, "")
        Else
            ErrorProvider1.SetError(Me.ComboBoxMailServer, "An SMTP server address required")
        End If


        ' And on Booleans evaluates both sides; formOk starts True, so it ends True only if
        ' sender, server and recipient all pass.
        formOk = formOk And fromOk
        formOk = formOk And ComboBoxMailServer.Text.Length > 0
        formOk = formOk And toOk

        OK_Button.Enabled = formOk
    End Sub

#End Region



End Class
End Namespace
