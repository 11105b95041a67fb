Imports System.Security.Cryptography
Imports System.Text

Public Class SimpleMD5
    ''' <summary>
    ''' Hashes the text's bytes in Encoding.Default, so the result depends on which encoding that
    ''' is, and returns the 16-byte MD5 as 32 lowercase hex characters.
    ''' </summary>
    Public Shared Function ComputeHash(toHash As String) As String
        Dim values As Byte() = System.Text.Encoding.[Default].GetBytes(toHash)
        Dim hash As Byte() = MD5.Create().ComputeHash(values)
        Dim result As New StringBuilder()
        For i As Integer = 0 To hash.Length - 1
            result.Append(hash(i).ToString("x2"))
        Next
        Return result.ToString()
    End Function
End Class
