' Builds and parses the SIP Via header value, of the form SIP/2.0/transport sent-by;params. The
' Value setter splits a header string into transport, sent-by, branch and the remaining raw
' parameters, and the getter reassembles them with branch first. EndPoint resolves sent-by through
' DNS to an address and port. The constructor taking a transport protocol prefixes the branch with
' the z9hG4bK cookie that IsBranchMagic tests for.
Imports System.Net

Partial Public Class SIPViaHeader
    Inherits SIPHeader

    Public Sub New(ByVal headerValue As String)
        MyBase.New("Via", headerValue)
    End Sub

    Public Sub New(ByVal protocol As SIPTransport.TransportProtocol, ByVal localEp As IPEndPoint, ByVal branch As String, ByVal ParamArray parameters As String())
        MyBase.New("Via", String.Format("{0}/{1} {2};branch=z9hG4bK{3}{4}", "SIP/2.0", protocol, localEp, branch, FormatParameters(parameters)))
    End Sub

    ''' <summary>
    ''' Each entry gets a leading semicolon; Nothing or an empty array yields an empty string.
    ''' </summary>
    Private Shared Function FormatParameters(ByVal parameters As String()) As String
        Dim s As New System.Text.StringBuilder
        If Not parameters Is Nothing Then
            For Each param As String In parameters
                s.AppendFormat(";{0}", param)
            Next
        End If
        Return s.ToString
    End Function

    Public Overrides Property Value() As String
        Get
            'SIP/2.0/TCP nm.example.com:5060;branch=z9hG4bK776sgdkse 
            Dim s As New System.Text.StringBuilder
            ' Reassembled from the parsed fields, so branch moves ahead of other parameters
            ' whatever its original position.
            s.AppendFormat("{0}/{1} {2}", "SIP/2.0", _transportProtocol, _sentBy)
            If _branch IsNot Nothing Then
                s.AppendFormat(";branch={0}", _branch)
            End If
            s.Append(FormatParameters(_parameters.ToArray))
            Return s.ToString
        End Get
        Set(ByVal value As String)
            If Not value.StartsWith("SIP/2.0" & "/") Then
                Throw New ArithmeticException
            End If
            'SIP/2.0/TCP nm.example.com:5060;branch=z9hG4bK776sgdkse 

            Dim spaceIndex As Integer = value.IndexOf(" "c, "SIP/2.0".Length + 1)
            _transportProtocol = value.Substring("SIP/2.0".Length + 1, spaceIndex - "SIP/2.0".Length - 1)
            ' The rest of the value starts after "SIP/2.0/", the transport name and
            ' one space.
            Dim rest As String = value.Substring(spaceIndex + 1)

            Dim params As String() = rest.Split(";"c)
            _sentBy = params(0).Trim
            _parameters = New List(Of String)
            For i As Integer = 1 To params.Length - 1
                Dim paramSepIndex As Integer = params(i).IndexOf("=")
                If paramSepIndex >= 0 Then
                    Dim key As String = params(i).Substring(0, paramSepIndex).Trim
                    Dim value2 As String = params(i).Substring(paramSepIndex + 1).Trim

                    Select Case key
                        Case "branch" : _branch = value2
                        Case Else : _parameters.Add(params(i))
                    End Select
                Else
                    _parameters.Add(params(i))
                End If
            Next
        End Set
    End Property

    Private _transportProtocol, _sentBy, _branch As String
    Private _parameters As List(Of String)
    Public ReadOnly Property EndPoint() As IPEndPoint
        Get
            ' A colon before the last ']' belongs to an IPv6 literal, so "[::1]" gets port 5060
            ' while "[::1]:5070" gets 5070; brackets are removed before the lookup and the first
            ' address returned is used.
            Dim index As Integer = _sentBy.LastIndexOf(":")
            If index < _sentBy.LastIndexOf("]") Then index = -1
            Dim host As String
            Dim port As Integer
            If index >= 0 Then
                host = _sentBy.Substring(0, index)
                port = CInt(_sentBy.Substring(index + 1))
            Else
                host = _sentBy
                port = 5060
            End If
            Dim hostentry As IPAddress() = Dns.GetHostAddresses(host.TrimStart("["c).TrimEnd("]"c))
            If hostentry.Length > 0 Then
                Return New IPEndPoint(hostentry(0), port)
            Else
                Throw New NullReferenceException("'Via' host not found")
            End If
        End Get
    End Property

    Public ReadOnly Property Branch As String
        Get
            Return _branch
        End Get
    End Property

    ''' <summary>
    ''' True only when branch starts with the z9hG4bK cookie.
    ''' </summary>
    Public ReadOnly Property IsBranchMagic As Boolean
        Get
            If _branch Is Nothing OrElse Not _branch.StartsWith("z9hG4bK") Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property Maddr As String
        Get
            Return GetParameter("maddr", Value)
        End Get
    End Property

    Public ReadOnly Property Received As String
        Get
            Return GetParameter("received", Value)
        End Get
    End Property

    Public ReadOnly Property Protocol As String
        Get
            Return _transportProtocol
        End Get
    End Property


End Class
