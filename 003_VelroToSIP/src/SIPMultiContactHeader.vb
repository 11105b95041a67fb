''' <summary>
''' A <see cref="SIPHeader"/> that specify multiple <see cref="SIPContactHeader">Contact</see>s.
''' </summary>
Public Class SIPMultiContactHeader
    Inherits SIPHeader
    ''' <summary>
    ''' Filled by the Value setter that the base constructor calls, so both constructors leave
    ''' parsed contacts here.
    ''' </summary>
    Private fContacts As SIPContactHeader()
    Public Sub New(ByVal headerName As String, ByVal headerValue As String)
        MyBase.New(headerName, headerValue)
    End Sub
    Public Sub New(ByVal headerName As String, contacts As SIPContactHeader())
        ' The setter reparses the joined text, so the stored array holds new SIPContactHeader
        ' objects rather than the ones passed in.
        MyBase.New(headerName, CombinedContactsValue(contacts))
    End Sub
    Public ReadOnly Property Contacts As SIPContactHeader()
        Get
            Return fContacts
        End Get
    End Property
    Private Shared Function CombinedContactsValue(contacts As SIPContactHeader()) As String
        Dim sb As New System.Text.StringBuilder()
        For Each contact As SIPContactHeader In contacts
            sb.Append(contact.ToString())
            sb.Append(", ")
        Next
        ' Removes the ", " left after the last contact.
        Return sb.ToString().TrimEnd(","c, " "c)
    End Function
    Public Overrides Property Value As String
        Get
            Return CombinedContactsValue(fContacts)
        End Get
        Set(value As String)
            ' Commas split contacts only outside angle brackets and double quotes, so "Doe, J"
            ' <sip:j@h>, <sip:k@h;a,b> yields two contacts.
            value = value.Trim()
            Dim result As New List(Of SIPContactHeader)
            Dim inBrackets As Boolean
            Dim inQuotes As Boolean
            Dim currentData As New System.Text.StringBuilder()
            For Each c As Char In value
                If inBrackets Then
                    currentData.Append(c)
                    If c = ">" Then inBrackets = False
                ElseIf inQuotes Then
                    currentData.Append(c)
                    If c = """" Then inQuotes = False
                ElseIf c = "<"c Then
                    currentData.Append(c)
                    inBrackets = True
                ElseIf c = """"c Then
                    currentData.Append(c)
                    inQuotes = True
                ElseIf c = ","c Then
                    result.Add(New SIPContactHeader("Contact", currentData.ToString().Trim()))
                    currentData = New System.Text.StringBuilder()
                Else
                    currentData.Append(c)
                End If
            Next
            ' Adds the final contact, which has no trailing comma; an empty value or a trailing
            ' comma adds no empty entry.
            If currentData.Length > 0 Then result.Add(New SIPContactHeader("Contact", currentData.ToString().Trim()))
            fContacts = result.ToArray()
        End Set
    End Property
End Class
