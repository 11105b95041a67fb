''' <summary>
''' Base for all header types. It keeps the header name and leaves storage and parsing of the value
''' to subclasses through the abstract Value property. The constructor assigns Value, so each
''' subclass parses its text while it is being constructed. ToString renders the header as "Name:
''' value". GetParameter and HasParameter give subclasses plain text lookups for ";name=value" and
''' flag parameters.
''' </summary>
Public MustInherit Class SIPHeader

    Public Sub New(ByVal headerName As String, ByVal headerValue As String)
        fName = headerName
        ' This runs the overriding setter before the subclass constructor body, so subclass
        ' setters must not depend on their own constructor having run.
        Me.Value = headerValue
    End Sub

    Public Const SIPVersion As String = "SIP/2.0"
    Public Const MAX_FORWARDS As Integer = 70

    Private fName As String

    Public Property Name() As String
        Get
            Return Me.fName
        End Get
        Set(ByVal value As String)
            fName = value
        End Set
    End Property

    Public MustOverride Property Value() As String
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(String.Format("{0}: ", Me.Name))

        ' Multi-line values are folded: each segment after the first starts on a new line with a
        ' tab, so "a", CRLF, "b" becomes "Name: a", then a line of tab and "b".
        Dim segments As String() = Split(Me.Value, ControlChars.CrLf)
        sb.Append(segments(0))
        For i As Integer = 1 To segments.Length - 1
            sb.Append(ControlChars.CrLf)
            sb.Append(ControlChars.Tab)
            sb.Append(segments(i))
        Next
        Return sb.ToString()
    End Function

    Protected Function GetParameter(ByVal parameter As String, ByVal headerValue As String) As String
        Dim idx As Integer = headerValue.IndexOf(";" & parameter & "=")
        If idx >= 0 Then
            ' The +2 skips the ';' and '=' around the name; for "tag" in ;tag=ab;q=1 this gives
            ' "ab", and with no later ';' the trimmed rest is returned.
            Dim tagUri As String = headerValue.Substring(idx + parameter.Length + 2)
            Dim idx2 As Integer = tagUri.IndexOf(";")
            If idx2 >= 0 Then
                Return tagUri.Substring(0, idx2).TrimEnd()
            Else
                Return tagUri.TrimEnd()
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A parameter counts whether it is a bare flag or has a value: ";lr;", ";lr=", ";lr&gt;" or a
    ''' trailing ";lr" all match, and because the full rendered Value is searched, text inside angle
    ''' brackets counts too.
    ''' </summary>
    Protected Function HasParameter(ByVal parameter As String) As Boolean
        Dim headerValue As String = Me.Value
        If headerValue.Contains(";" & parameter & ";") Then
            Return True
        ElseIf headerValue.Contains(";" & parameter & "=") Then
            Return True
        ElseIf headerValue.Contains(";" & parameter & ">") Then
            Return True
        ElseIf headerValue.EndsWith(";" & parameter) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
