' Packs files into a temporary zip archive and either returns its path or sends it as one mail
' attachment over SMTP. Both ShowEmailDialog overloads only open a DialogEmailLog, handing it the
' folder, the file masks, the default server and CompressAndEmailFile as a callback.
' CompressAndEmailFile builds the archive, attaches it, sends the message and then deletes the
' temporary file. CompressFiles builds the same archive but leaves the file for its caller.
Imports System.IO
Imports System.Text
Imports System.Net.Mail
Imports Xceed.Zip
Imports Xceed.FileSystem
Imports VelroTo.Common.Forms

Namespace Compression

    ''' <summary>
    '''     Used to compress and Email files.
    ''' </summary>
    Public NotInheritable Class Zip
        ''' <summary>
        '''     Zip compress and optionally Email a log files.
        ''' </summary>
        Public Shared Sub ShowEmailDialog(ByVal folder As String, ByVal filemasks As DialogEmailLog.fileMask(), _
                ByVal defaultSmtpServer As String)
            ' The dialog gets CompressAndEmailFile as a delegate rather than doing the zipping
            ' itself, and the Using block disposes it once ShowDialog returns.
            Using d As New DialogEmailLog(folder, filemasks, defaultSmtpServer, AddressOf CompressAndEmailFile)
                d.ShowDialog()
            End Using
        End Sub

        ''' <summary>
        '''     Zip compress and optionally Email a log files.
        ''' </summary>
        Public Shared Sub ShowEmailDialog(ByVal folder As String, ByVal filemask As String, ByVal defaultSmtpServer As String)
            ' The single mask is wrapped in a one-element fileMask array with select mode newest,
            ' so this overload acts as the array overload with one mask.
            Using dialog As New DialogEmailLog(folder, New DialogEmailLog.fileMask() {New DialogEmailLog.fileMask(filemask, DialogEmailLog.fileMaskSelectMode.newest)}, _
                    defaultSmtpServer, AddressOf CompressAndEmailFile)
                dialog.ShowDialog()
            End Using
        End Sub

        Public Shared Sub CompressAndEmailFile(ByVal mailServer As String, ByVal fromAddress As String, ByVal toAddress As String, _
                ByVal subject As String, ByVal files As String(), ByVal body As String)
            Dim zipFile As String = My.Computer.FileSystem.GetTempFileName
            Try
                Using msg As New MailMessage(fromAddress, toAddress, subject, body)
                    Dim sb As New StringBuilder
                    Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"

                    Dim file As New DiskFile(zipFile)
                    ' GetTempFileName has already created an empty file under this name, so it is
                    ' deleted here to let file.Create make it afresh for the archive.
                    System.IO.File.Delete(zipFile)
                    file.Create()
                    Dim archive As New ZipArchive(file)
                    ' add files to zip file
                    For Each f As String In files
                        ' Each path's folder is opened and only the file matching its bare name is
                        ' copied into the archive, while its name is collected for a default body.
                        Dim fi As New FileInfo(f)
                        sb.AppendLine(fi.Name)
                        Dim folder As New DiskFolder(fi.DirectoryName)
                        folder.CopyFilesTo(archive, False, True, fi.Name)
                    Next

                    ' The attachment is made only after every file is in the archive, so it reads
                    ' the finished zip.
                    Dim attach As New Net.Mail.Attachment(zipFile, "application/zip")

                    ' One file "app.log" is attached as "app.log.zip", while several files are
                    ' named after the product, for example "Tool logs.zip".
                    If files.Length = 1 Then
                        Dim fi As New FileInfo(files(0))
                        attach.Name = fi.Name & ".zip"
                    Else
                        attach.Name = My.Application.Info.ProductName & " logs.zip"
                    End If

                    msg.Attachments.Add(attach)
                    ' A null or empty body is replaced by the attached file names, one per line.
                    If String.IsNullOrEmpty(body) Then
                        msg.Body = sb.ToString
                    End If
                    ' Sending happens inside the message's Using block, so disposing the message
                    ' releases the attachment's hold on the zip before the Finally block deletes
                    ' it.
                    Using smtp As New SmtpClient(mailServer)
                        smtp.Send(msg)
                    End Using
                End Using
            Finally
                ' IO and access errors from the cleanup are swallowed so they do not replace the
                ' outcome of sending, while other exceptions still propagate.
                Try
                    System.IO.File.Delete(zipFile)
                Catch ex As IOException
                Catch ex As System.UnauthorizedAccessException
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Returns the path of the temporary zip file, which the caller must delete when done.
        ''' </summary>
        Public Shared Function CompressFiles(ByVal files As String()) As String
            Dim zipFile As String = My.Computer.FileSystem.GetTempFileName
            Dim sb As New StringBuilder
            Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"

            Dim file As New DiskFile(zipFile)
            System.IO.File.Delete(zipFile)
            file.Create()
            Dim archive As New ZipArchive(file)
            ' add files to zip file
            For Each f As String In files
                Dim fi As New FileInfo(f)
                sb.AppendLine(fi.Name)
                Dim folder As New DiskFolder(fi.DirectoryName)
                folder.CopyFilesTo(archive, False, True, fi.Name)
            Next
            Return zipFile
        End Function

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated.
        ''' </summary>
        Private Sub New()
            ' only static methods
        End Sub
    End Class
End Namespace
