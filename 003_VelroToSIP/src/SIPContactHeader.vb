''' <summary>
''' A <see cref="SIPHeader"/> that specifies a single contact, such as Contact, From or To.
''' </summary>
Public Class SIPContactHeader
    Inherits SIPHeader

    ''' <summary>
    ''' Nothing means no display name was given; Value then omits the quoted name, and DisplayName
    ''' falls back to the URI's user info.
    ''' </summary>
    Private fDisplayName As String
    Private fUri As Uri
    Private fTag As String
    Private fExpires As String
    Private fQ As String

    ''' <summary>
    ''' Parsing happens in the Value setter, which the base constructor calls with headerValue.
    ''' </summary>
    Public Sub New(ByVal headerName As String, ByVal headerValue As String)
        MyBase.New(headerName, headerValue)
    End Sub

    Public Sub New(ByVal headerName As String, ByVal displayName As String, ByVal uri As Uri, ByVal tag As String)
        ' An empty value makes the setter leave every field Nothing; the fields are then assigned
        ' directly, so no parsing takes place.
        MyBase.New(headerName, "")
        fDisplayName = displayName
        fUri = uri
        fTag = tag
    End Sub

    Public Property DisplayName() As String
        Get
            If fDisplayName Is Nothing Then
                ' This requires Uri to be set when no display name is stored; for sip:alice@host
                ' UserInfo is "alice", and TrimEnd strips any trailing '@'.
                Dim userInfo As String = Uri.UserInfo
                Return userInfo.TrimEnd("@"c)
            End If
            Return fDisplayName
        End Get
        Set(ByVal value As String)
            fDisplayName = value
        End Set
    End Property

    Public Property Uri() As Uri
        Get
            Return fUri
        End Get
        Set(ByVal value As Uri)
            fUri = value
        End Set
    End Property

    Public Property Tag() As String
        Get
            Return fTag
        End Get
        Set(ByVal value As String)
            fTag = value
        End Set
    End Property

    Public Property Expires() As String
        Get
            Return fExpires
        End Get
        Set(ByVal value As String)
            fExpires = value
        End Set
    End Property

    Public Property Q() As String
        Get
            Return fQ
        End Get
        Set(ByVal value As String)
            fQ = value
        End Set
    End Property

    Public Overrides Property Value() As String
        Get
            Dim sb As New System.Text.StringBuilder()
            If fDisplayName IsNot Nothing Then
                sb.AppendFormat("""{0}"" ", fDisplayName)
            End If
            ' fUri must be set before Value is read, and the URI is always wrapped in angle
            ' brackets, so name Bob with tag 12 renders as "Bob" <sip:bob@host>;tag=12.
            sb.AppendFormat("<{0}>", fUri.AbsoluteUri)
            If fTag IsNot Nothing Then
                sb.AppendFormat(";tag={0}", fTag)
            End If
            If fExpires IsNot Nothing Then
                sb.AppendFormat(";expires={0}", fExpires)
            End If
            If fQ IsNot Nothing Then
                sb.AppendFormat(";q={0}", fQ)
            End If
            Return sb.ToString()
        End Get
        Set(ByVal value As String)
            ' These are reset before parsing, so a Nothing or empty value leaves name, URI and tag
            ' as Nothing.
            fDisplayName = Nothing
            fUri = Nothing
            fTag = Nothing
            If value IsNot Nothing AndAlso value.Length > 0 Then
                Dim idx As Integer = value.IndexOf("<")
                ' Without angle brackets, the text up to the first ';' is the URI; for example,
                ' sip:bob@host;tag=7 gives URI sip:bob@host and leaves ;tag=7 for the parameter
                ' lookups.
                If idx < 0 Then
                    Dim idx2 As Integer = value.IndexOf(";")
                    If idx2 < 0 Then
                        fUri = New Uri(value)
                    Else
                        fUri = New Uri(value.Substring(0, idx2))
                        value = value.Substring(idx2)
                    End If
                Else
                    ' Text before '<' is the display name with surrounding double quotes removed,
                    ' so "Bob" <sip:b@h> yields Bob.
                    If idx > 0 Then
                        fDisplayName = value.Substring(0, idx).TrimEnd()
                        If fDisplayName.StartsWith("""") AndAlso fDisplayName.EndsWith("""") Then
                            fDisplayName = fDisplayName.Substring(1, fDisplayName.Length - 2)
                        End If
                        value = value.Substring(idx)
                    End If
                    Dim endIdx As Integer = value.IndexOf(">")
                    If endIdx < 0 Then
                        Throw New ArgumentException("Header value does not contain >", "HeaderValue")
                    End If
                    ' Only what follows '>' is kept for parameter lookup, so a parameter inside
                    ' the brackets, as in <sip:b@h;tag=1>, is not read as the header's tag.
                    fUri = New Uri(value.Substring(1, endIdx - 1))
                    value = value.Substring(endIdx + 1)
                End If
                ' GetParameter searches for ';name=', so each of these stays Nothing when its
                ' parameter is absent.
                fTag = GetParameter("tag", value)
                fExpires = GetParameter("expires", value)
                fQ = GetParameter("q", value)
            End If
        End Set
    End Property
End Class
