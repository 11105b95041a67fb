Imports ICSharpCode.SharpZipLib.GZip

Namespace Compression
    ''' <summary>
    ''' A gzip stream whose header carries the original file name; Close writes the trailer and
    ''' leaves the target stream open when leaveOpen is set.
    ''' </summary>
    Public Class NamedGZipStream
        Inherits GZipOutputStream

        Public Sub New(ByVal baseStream As IO.Stream, ByVal name As String, ByVal leaveOpen As Boolean)
            MyBase.New(baseStream)
            FileName = name
            IsStreamOwner = Not leaveOpen
        End Sub
    End Class
End Namespace
