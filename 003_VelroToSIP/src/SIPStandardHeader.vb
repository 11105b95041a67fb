Public Class SIPStandardHeader
    Inherits SIPHeader

    Private _Value As String

    ''' <summary>
    ''' Create a new instance
    ''' </summary>
    ''' <param name="headerName">Header name</param>
    ''' <param name="headerValue">Header value</param>
    Sub New(ByVal headerName As String, ByVal headerValue As String)
        MyBase.New(headerName, headerValue)
    End Sub

    ''' <summary>
    ''' Header value
    ''' </summary>
    Public Overloads Overrides Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal HeaderValue As String)
            _Value = HeaderValue
        End Set
    End Property

End Class
