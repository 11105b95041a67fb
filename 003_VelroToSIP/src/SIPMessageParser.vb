''' <summary>
''' Reading a received message: the headers (folded lines joined, comma lists of Via, Route and
''' Record-Route split) and the body that Content-Length gives.
''' </summary>
Partial Public Class SIPMessage

    ''' <summary>Reads everything after the first line into this message.</summary>
    Friend Sub Parse(ByVal text As String)
        ' The header block ends at the first blank line: CRLF CRLF is tried first, then bare LF
        ' LF, so a message using only LF still splits; the separator found is kept because its
        ' length gives the body offset below.
        Dim separator As String = ControlChars.CrLf & ControlChars.CrLf
        Dim headerEnd As Integer = text.IndexOf(separator)
        If headerEnd < 0 Then
            separator = ControlChars.Lf & ControlChars.Lf
            headerEnd = text.IndexOf(separator)
        End If

        Dim lines As New List(Of String)
        ' With no blank line at all, the whole text is read as headers and the body step below is
        ' skipped.
        Dim head As String = If(headerEnd < 0, text, text.Substring(0, headerEnd))
        ' CR is dropped so both line endings split on LF, and Skip(1) leaves out the request or
        ' status line, which the subclasses read themselves; a line starting with space or tab is
        ' a fold and is joined to the previous line with one space, so "Subject: a" then " b"
        ' gives "Subject: a b"; empty lines are skipped.
        For Each line As String In head.Replace(ControlChars.Cr, "").Split(ControlChars.Lf).Skip(1)
            If line.Length > 0 AndAlso (line(0) = " "c OrElse line(0) = ControlChars.Tab) AndAlso lines.Count > 0 Then
                lines(lines.Count - 1) &= " " & line.Trim()
            ElseIf line.Length > 0 Then
                lines.Add(line)
            End If
        Next

        For Each line As String In lines
            Dim colon As Integer = line.IndexOf(":"c)
            ' A line with no colon, or one starting with a colon, has no name and is ignored.
            If colon <= 0 Then Continue For
            Dim name As String = line.Substring(0, colon).Trim()
            Dim value As String = line.Substring(colon + 1).Trim()
            Select Case name.ToLowerInvariant()
                Case "content-type", "c"
                    ContentType = value
                Case "content-length", "l"
                    ' A Content-Length that is not a number makes CInt throw, so the whole parse
                    ' fails.
                    ContentLength = CInt(value)
                ' Each comma-separated entry becomes its own header, in order, so "SIP/2.0/UDP
                ' a;branch=x, SIP/2.0/UDP b" gives two Via headers.
                Case "via", "v", "route", "record-route"
                    For Each part As String In SplitList(value)
                        Headers.Add(CreateHeader(name, part))
                    Next
                Case Else
                    Headers.Add(CreateHeader(name, value))
            End Select
        Next

        ' Content-Length is applied only after every header is read, so its position among the
        ' headers does not matter; a longer remainder is cut to that length, a shorter one is kept
        ' whole, and an empty one leaves Body unset.
        If headerEnd >= 0 Then
            Dim text2 As String = text.Substring(headerEnd + separator.Length)
            If text2.Length > ContentLength Then text2 = text2.Substring(0, ContentLength)
            If text2.Length > 0 Then Body = text2
        End If
    End Sub

    ''' <summary>The header class for a name, full or compact (v, f, t, m, i).</summary>
    Private Shared Function CreateHeader(ByVal name As String, ByVal value As String) As SIPHeader
        ' Compact names are mapped to their full names, so "f: ..." gives a From header; Route and
        ' Record-Route keep the name as received.
        Select Case name.ToLowerInvariant()
            Case "via", "v" : Return New SIPViaHeader(value)
            Case "from", "f" : Return New SIPContactHeader("From", value)
            Case "to", "t" : Return New SIPContactHeader("To", value)
            ' For "Contact: *" the single-line If does not return, so control leaves the Select
            ' and a standard header with the received name is built.
            Case "contact", "m" : If value <> "*" Then Return New SIPContactHeader("Contact", value)
            Case "cseq" : Return New SIPCallSequenceHeader(value)
            Case "route", "record-route" : Return New SIPRouteHeader(name, value)
            Case "call-id", "i" : Return New SIPStandardHeader("Call-ID", value)
        End Select
        Return New SIPStandardHeader(name, value)
    End Function

    ''' <summary>Splits a header value on the commas outside quotes and angle brackets.</summary>
    Private Shared Function SplitList(ByVal value As String) As List(Of String)
        ' A comma splits only outside quotes and angle brackets: each double quote toggles quoted,
        ' "<" sets bracketed and ">" clears it, and the loop runs one past the end to emit the
        ' last part, so "\"Doe, J\" <sip:a>, <sip:b>" gives two parts and an empty value gives one
        ' empty part.
        Dim parts As New List(Of String)
        Dim start As Integer
        Dim quoted, bracketed As Boolean
        For i As Integer = 0 To value.Length
            If i = value.Length OrElse (value(i) = ","c AndAlso Not quoted AndAlso Not bracketed) Then
                parts.Add(value.Substring(start, i - start).Trim())
                start = i + 1
            ElseIf value(i) = """"c Then
                quoted = Not quoted
            ElseIf value(i) = "<"c OrElse value(i) = ">"c Then
                bracketed = value(i) = "<"c
            End If
        Next
        Return parts
    End Function
End Class
