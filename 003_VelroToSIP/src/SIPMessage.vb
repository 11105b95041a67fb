''' <summary>
''' This class represents a SIP Message.
''' </summary>
Partial Public Class SIPMessage
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The only way to add, edit or remove a <see cref="SIPHeader"/> from the message is through this <see cref="List(Of SIPHeader)"></see>
    ''' </summary>
    ''' <value>A <see cref="List(Of SIPHeader)"></see> to retrieve headers.</value>
    ''' <returns>A <see cref="List(Of SIPHeader)"></see> that represents current message headers.</returns>
    Public ReadOnly Property Headers() As New List(Of SIPHeader)
    ''' <summary>
    ''' The body of the message.
    ''' </summary>
    ''' <value>The message body.</value>
    ''' <returns>A <see cref="System.String"/> representing the message body, if any. Otherwise <c>Nothing</c>.</returns>
    Public Property Body() As String
    ''' <summary>
    ''' The content type of the body.
    ''' </summary>
    ''' <value>The content type as specified for the attribute <c>Content-Type</c>.</value>
    ''' <returns>The message content type.</returns>
    ''' <remarks>This property represents the value specified in the attribute <c>Content-Type</c>.</remarks>
    Public Property ContentType() As String = "text/plain"
    ''' <summary>
    ''' The body length.
    ''' </summary>
    ''' <value>The number of bytes into the body.</value>
    ''' <returns>A value indicating the number of bytes.</returns>
    ''' <remarks>This value is read from Content-Length header.</remarks>
    Public Property ContentLength() As Integer = 0
    ''' <summary>
    ''' First header named Via in list order, or Nothing when there is none. The cast assumes
    ''' every header named Via is a SIPViaHeader.
    ''' </summary>
    Public ReadOnly Property FirstVia() As SIPViaHeader
        Get
            Dim viaList As List(Of SIPHeader) = Me.Vias
            If viaList.Count > 0 Then
                Return CType(viaList(0), SIPViaHeader)
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Builds a new list on each call, so adding to or removing from it leaves Headers
    ''' unchanged.
    ''' </summary>
    Public ReadOnly Property Vias() As List(Of SIPHeader)
        Get
            Return Me.GetHeaders("Via")
        End Get
    End Property
    Public ReadOnly Property ContactHeader() As SIPContactHeader
        Get
            Return CType(Me.GetHeader("Contact"), SIPContactHeader)
        End Get
    End Property
    ''' <summary>
    ''' Parses the first Contact header's value into a fresh SIPMultiContactHeader, so a
    ''' comma-separated list in one header yields several contacts. Returns Nothing when the
    ''' header is absent or empty. Edits to the result are not written back to Headers.
    ''' </summary>
    Public ReadOnly Property ContactHeaders() As SIPMultiContactHeader
        Get
            Dim header As SIPHeader = Me.GetHeader("Contact")
            If header Is Nothing OrElse String.IsNullOrEmpty(header.Value) Then
                Return Nothing
            Else
                Return New SIPMultiContactHeader("Contact", header.Value)
            End If
        End Get
    End Property
    Public ReadOnly Property ToHeader() As SIPContactHeader
        Get
            Return CType(Me.GetHeader("To"), SIPContactHeader)
        End Get
    End Property
    Public ReadOnly Property FromHeader() As SIPContactHeader
        Get
            Return CType(Me.GetHeader("From"), SIPContactHeader)
        End Get
    End Property
    Public ReadOnly Property CSeqHeader() As SIPCallSequenceHeader
        Get
            Return CType(Me.GetHeader("CSeq"), SIPCallSequenceHeader)
        End Get
    End Property
    Public ReadOnly Property CallIdHeader() As SIPHeader
        Get
            Return Me.GetHeader("Call-ID")
        End Get
    End Property
    Public ReadOnly Property RecordRouteHeaders() As List(Of SIPHeader)
        Get
            Return Me.GetHeaders("Record-Route")
        End Get
    End Property
    Public ReadOnly Property FirstRouteHeader() As SIPHeader
        Get
            Return Me.GetHeader("Route")
        End Get
    End Property
    Public ReadOnly Property RouteHeaders() As List(Of SIPHeader)
        Get
            Return Me.GetHeaders("Route")
        End Get
    End Property
    ''' <summary>
    ''' Names match case-insensitively, Nothing entries are skipped, and the first match in list
    ''' order wins.
    ''' </summary>
    Public Function GetHeader(ByVal name As String) As SIPHeader
        For Each header As SIPHeader In Me.Headers
            If Not header Is Nothing AndAlso String.Equals(header.Name, name, StringComparison.InvariantCultureIgnoreCase) Then
                Return header
            End If
        Next
        Return Nothing
    End Function
    Public Function GetHeaders(ByVal name As String) As List(Of SIPHeader)
        Dim result As New List(Of SIPHeader)
        For Each header As SIPHeader In Me.Headers
            If Not header Is Nothing AndAlso String.Equals(header.Name, name, StringComparison.InvariantCultureIgnoreCase) Then
                result.Add(header)
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Writes headers in list order, then Content-Type and Content-Length, a blank line and the
    ''' body. Nothing entries in Headers are skipped. This trims trailing line breaks from Body
    ''' itself, so the property changes as a side effect.
    ''' </summary>
    Public Overridable Function GetMessage() As String
        Dim sb As New System.Text.StringBuilder()
        For Each header As SIPHeader In Me.Headers
            If Not header Is Nothing Then
                sb.Append(header.ToString()).Append(ControlChars.CrLf)
            End If
        Next
        ' Without a body no Content-Type line is written, only a zero length.
        If Body Is Nothing Then
            sb.AppendFormat("Content-Length: 0")
            sb.Append(ControlChars.CrLf)
        Else
            sb.AppendFormat("Content-Type: {0}", ContentType)
            sb.Append(ControlChars.CrLf)
            ' The double break is tested first, so only one trailing pair is removed. "v=0"
            ' followed by two CRLF becomes "v=0"; any further breaks stay.
            If Body.EndsWith(ControlChars.CrLf & ControlChars.CrLf) Then
                Body = Body.Substring(0, Body.Length - 4)
            ElseIf Body.EndsWith(ControlChars.CrLf) Then
                Body = Body.Substring(0, Body.Length - 2)
            End If
            ' The +2 counts the CRLF appended after the body. A body of "v=0" gives
            ' Content-Length 5.
            sb.AppendFormat("Content-Length: {0}", CStr(Body.Length + 2))
            sb.Append(ControlChars.CrLf)
            sb.Append(ControlChars.CrLf)
            sb.Append(Body)
        End If
        sb.Append(ControlChars.CrLf)
        Return sb.ToString()
    End Function
End Class
