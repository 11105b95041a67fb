Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class SimpleAES
    'Array containing Key and IV for decoding (the real values must be supplied)
    Private Shared Key() As Byte = New Byte(31) {}
    Private Shared IV() As Byte = New Byte(15) {}

    'Encryptor object
    Private ct As ICryptoTransform
    'Decryptor object
    Private ctDecrypt As ICryptoTransform
    'Text encoding
    Private encoding As UTF8Encoding

    Public Sub New()
        Dim progAES As New RijndaelManaged
        ct = progAES.CreateEncryptor(Key, IV)
        ctDecrypt = progAES.CreateDecryptor(Key, IV)
        encoding = New UTF8Encoding()
    End Sub

    'Encrypts a string and returns the result Base64 encoded
    Public Function Encrypt(ByVal unencrypted As String) As String
        Return Convert.ToBase64String(Encrypt(encoding.GetBytes(unencrypted)))
    End Function

    'Decrypts a Base64 encoded string
    Public Function Decrypt(ByVal encrypted As String) As String
        Return encoding.GetString(Decrypt(Convert.FromBase64String(encrypted)))
    End Function

    Public Function Encrypt(ByVal buffer As Byte()) As Byte()
        ' Create a memory stream
        Dim ms As New MemoryStream()
        ' Create a CryptoStream and call it encStream
        Using encStream As New CryptoStream(ms, ct, CryptoStreamMode.Write)
            ' Encrypt the data
            encStream.Write(buffer, 0, buffer.Length)
        End Using

        ' Return the encrypted data as a byte array
        Return ms.ToArray()
    End Function
    Public Function Decrypt(ByVal buffer As Byte()) As Byte()
        ' Create a memory stream
        Dim ms As New MemoryStream()
        ' Create a CryptoStream and call it encStream
        Using encStream As New CryptoStream(ms, ctDecrypt, CryptoStreamMode.Write)
            ' Decrypt the data
            encStream.Write(buffer, 0, buffer.Length)
        End Using

        ' Return the decrypted data as a byte array
        Return ms.ToArray()
    End Function
End Class
