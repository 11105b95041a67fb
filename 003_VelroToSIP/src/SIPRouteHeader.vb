''' <summary>
''' Represents a SIP route header, with help methods for working with the uris.
''' </summary>
Public Class SIPRouteHeader
    Inherits SIPHeader

    Private _Uri As Uri
    Private _Parameters As List(Of String)

    ''' <summary>
    ''' Create a new instance
    ''' </summary>
    ''' <param name="headerName">Header name</param>
    ''' <param name="headerValue">Header value</param>
    Sub New(ByVal headerName As String, ByVal headerValue As String)
        MyBase.New(headerName, headerValue)
    End Sub

    ''' <summary>
    ''' Create a new instance
    ''' </summary>
    ''' <param name="headerName">Header name</param>
    ''' <param name="uri">Header uri</param>
    Sub New(ByVal headerName As String, ByVal uri As System.Uri)
        MyBase.New(headerName, String.Format("<{0}>", uri))
    End Sub

    ''' <summary>
    ''' Tests to see if the header is for a loose router instance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsLooseRouter() As Boolean
        Get
            For Each param As String In _Parameters
                If param.ToLowerInvariant.StartsWith("lr=") Then
                    Return True
                ElseIf param.ToLowerInvariant = "lr" Then
                    Return True
                End If
            Next
        End Get
    End Property

    Private Shared Function ArrayToString(ByVal parameters As String()) As String
        Dim value As New Text.StringBuilder
        If (Not (parameters) Is Nothing) Then
            Dim param As String
            For Each param In parameters
                value.AppendFormat(";{0}", param)
            Next
        End If
        Return value.ToString
    End Function

    ''' <summary>
    ''' Header value
    ''' </summary>
    Public Overrides Property Value() As String
        Get
            Dim result As New Text.StringBuilder()
            result.AppendFormat("<{0}", _Uri)
            result.Append(ArrayToString(_Parameters.ToArray()))
            result.Append(">")
            Return result.ToString
        End Get
        Set(ByVal HeaderValue As String)
            _Uri = Nothing
            _Parameters = Nothing
            If ((HeaderValue IsNot Nothing) _
                        AndAlso (HeaderValue.Length > 0)) Then
                ' There may be different formats for the route value, for example "<sip:...>" or
                ' a "Simple name <sip:...>". In our case we won't accept the simple name version.
                ' If in the future we need to look at the name, then we shall have to write code
                ' for reading that.
                Dim startPoint As Integer = HeaderValue.IndexOf("<")
                If (startPoint >= 0) Then
                    If (startPoint > 0) Then
                        HeaderValue = HeaderValue.Substring(startPoint)
                    End If
                    Dim EndPoint As Integer = HeaderValue.IndexOf(">")
                    If (EndPoint < 0) Then
                        Throw New ArgumentException("Header value does not contain >", "HeaderValue")
                    End If
                    HeaderValue = HeaderValue.Substring(1, (EndPoint - 1))
                End If
                Dim parts As String() = HeaderValue.Split(";"c)
                Dim ptr As Integer
                _Parameters = New List(Of String)
                _Uri = New System.Uri(parts(0))
                For ptr = 1 To (parts.Length - 1)
                    _Parameters.Add(parts(ptr))
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Remote Uri - only has a value if set via the header value (otherwise it's null)
    ''' </summary>
    Public ReadOnly Property Uri() As Uri
        Get
            Return _Uri
        End Get
    End Property

End Class
