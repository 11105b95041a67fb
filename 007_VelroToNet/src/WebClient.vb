Imports System.Net

''' <summary>
''' Adds a passive-mode switch to the framework web client. The setting reaches FTP requests
''' only.
''' </summary>
Public Class WebClient
    Inherits System.Net.WebClient

    ''' <summary>
    ''' Gets or sets a value that indicates whether a passive FTP connection should be used between the client and server to download data. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UsePassive() As Boolean = True

    ''' <summary>
    ''' Returns (and applies to) a WebRequest object that will be used to perform the DownloadFile, UploadFile, DownloadString, UploadString, DownloadData, and UploadData operations.
    ''' </summary>
    ''' <param name="address"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As System.Net.WebRequest
        Dim r As WebRequest = MyBase.GetWebRequest(address)
        ' HTTP and other non-FTP requests come back unchanged. Only an FtpWebRequest takes
        ' UsePassive, which defaults to True.
        Dim ftpr As FtpWebRequest = TryCast(r, FtpWebRequest)
        If ftpr IsNot Nothing Then
            ftpr.UsePassive = UsePassive
        End If
        Return r
    End Function

End Class
