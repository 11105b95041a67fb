' Compresses chosen files into gzip temp files and mails them as attachments, and opens the
' file-picking dialog wired to do this. Both ShowEmailDialog overloads pass CompressAndEmailFile
' as the dialog's callback. CompressAndEmailFile writes each input through a NamedGZipStream into
' its own temp file, attaches it, sends with SmtpClient, and deletes the temp files in Finally
' whether or not sending succeeded.
Imports System.Net.Mail
Imports System.IO

Namespace Compression
Public NotInheritable Class GZip

#Region "Constructor"
    ''' <summary>
    ''' Private so the class cannot be instantiated; it only exposes shared members.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region "Shared Public Methods"
    Public Shared Sub ShowEmailDialog(ByVal folder As String, ByVal filemasks() As DialogEmailLog.fileMask, ByVal defaultSmtpServer As String)
        Using dialog As New DialogEmailLog(folder, filemasks, defaultSmtpServer, AddressOf CompressAndEmailFile)
            dialog.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Wraps the single pattern in a newest-mode mask, so only the most recently written match
    ''' starts checked.
    ''' </summary>
    Public Shared Sub ShowEmailDialog(ByVal folder As String, ByVal filemask As String, ByVal defaultSmtpServer As String)
        Using dialog As New DialogEmailLog(folder, New DialogEmailLog.fileMask() {New DialogEmailLog.fileMask(filemask, DialogEmailLog.fileMaskSelectMode.newest)}, defaultSmtpServer, AddressOf CompressAndEmailFile)
            dialog.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Exceptions from reading, compressing or sending reach the caller; the dialog catches and
    ''' shows them.
    ''' </summary>
    Public Shared Sub CompressAndEmailFile(ByVal mailServer As String, ByVal fromAddress As String, ByVal toAddress As String, ByVal subject As String, _
                                 ByVal files As String(), ByVal body As String)
        Dim tempfiles As New ArrayList
        Try
            Using message As New System.Net.Mail.MailMessage(fromAddress, toAddress, subject, body)
                Dim jobsBuilder As New System.Text.StringBuilder()

                For Each filePath As String In files
                    Dim inputFile As New FileInfo(filePath)
                    jobsBuilder.AppendLine(inputFile.Name)
                    ' The temp path is recorded before writing so Finally deletes it even if
                    ' compression fails partway.
                    Dim tempfile As String = My.Computer.FileSystem.GetTempFileName
                    tempfiles.Add(tempfile)
                    Using tempFileStream As FileStream = New FileStream(tempfile, FileMode.Create, FileAccess.Write, FileShare.None)

                        ' FileShare.ReadWrite lets an input still open for writing by another
                        ' process, such as a live log, be read.
                        Using infileStream As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), _
                                                gZipStream As NamedGZipStream = New NamedGZipStream(tempFileStream, inputFile.Name, True)
                            CopyStream(infileStream, gZipStream)
                            gZipStream.Close()
                        End Using
                        tempFileStream.Close()
                    End Using
                    ' The attachment reads the temp file by path; it is disposed with the message
                    ' before Finally deletes the file. The ".gz" name shows the original file name
                    ' to the recipient.
                    Dim attachment As System.Net.Mail.Attachment = New System.Net.Mail.Attachment(tempfile, "application/x-gzip")
                    attachment.Name = inputFile.Name & ".gz"
                    message.Attachments.Add(attachment)
                Next
                ' With no comments entered, the body becomes the list of attached file names, one
                ' per line.
                If String.IsNullOrEmpty(body) Then
                    message.Body = jobsBuilder.ToString()
                End If
                Using smtpClient As New SmtpClient(mailServer)
                    smtpClient.Send(message)
                End Using
            End Using
        Finally
            ' Delete errors are swallowed so one locked temp file neither replaces the send result
            ' nor stops the rest being removed.
            For Each file As String In tempfiles
                Try
                    IO.File.Delete(file)
                Catch ex1 As IO.IOException
                Catch ex2 As UnauthorizedAccessException
                End Try
            Next
        End Try
  
    End Sub

#End Region

#Region "Shared Private Methods"

    ''' <summary>
    ''' Copies in 4096-byte blocks until Read returns 0 at end of stream; only len bytes are
    ''' written, so a final short read of 100 bytes writes just those 100.
    ''' </summary>
    Private Shared Sub CopyStream(ByVal input As Stream, ByVal output As Stream)
        Dim buffer() As Byte = New Byte(4095) {}
        Dim len As Integer
        Do
            len = input.Read(buffer, 0, 4096)
            If len <= 0 Then
                Exit Do
            End If
            output.Write(buffer, 0, len)
        Loop
    End Sub

#End Region

End Class
End Namespace
