Imports System.Net

''' <summary>
''' A SIP response: the status code and reason phrase of its first line, over the headers and
''' body of <see cref="SIPMessage"/>.
''' </summary>
Public Class SIPResponse
    Inherits SIPMessage

    Public Enum ResponseStatusCodes
        Trying = 100
        Ringing = 180
        SessionProgress = 183
        OK = 200
        Accepted = 202
        Unauthorized = 401
        NotFound = 404
        ProxyAuthenticationRequired = 407
        RequestTimeout = 408
        TemporarilyUnavailable = 480
        CallTransactionDoesNotExist = 481
        BusyHere = 486
        RequestTerminated = 487
        NotAcceptableHere = 488
        RequestPending = 491
        ServerInternalError = 500
        Decline = 603
    End Enum

    Public Property StatusCode As Integer
    Public Property ReasonPhrase As String
    Public Property ReceivedFrom As IPEndPoint
    ''' <summary>Where the response goes; set by the transaction that sends it.</summary>
    Public Property SendTo As IPEndPoint

    ''' <summary>Parses a received response.</summary>
    Public Sub New(ByVal text As String, ByVal receivedFrom As IPEndPoint)
        Me.ReceivedFrom = receivedFrom
        Dim firstLine As String = text.Substring(0, text.IndexOf(ControlChars.Lf)).Trim()
        Dim parts As String() = firstLine.Split(New Char() {" "c}, 3)
        StatusCode = CInt(parts(1))
        ReasonPhrase = If(parts.Length > 2, parts(2), "")
        Parse(text)
    End Sub

    ''' <summary>
    ''' A response to a request: its Vias, From, Call-ID and CSeq, and its To with the given tag
    ''' added when the To has none.
    ''' </summary>
    Public Sub New(ByVal request As SIPRequest, ByVal status As ResponseStatusCodes, ByVal toTag As String)
        StatusCode = status
        ReasonPhrase = GetReasonPhrase(status)
        Headers.AddRange(request.Vias)
        Headers.Add(request.FromHeader)
        Dim toHeader As New SIPContactHeader("To", request.ToHeader.Value)
        If toHeader.Tag Is Nothing Then toHeader.Tag = toTag
        Headers.Add(toHeader)
        Headers.Add(request.CallIdHeader)
        Headers.Add(request.CSeqHeader)
    End Sub

    Public ReadOnly Property Provisional As Boolean
        Get
            Return StatusCode < 200
        End Get
    End Property

    Public Overrides Function GetMessage() As String
        Return String.Format("{0} {1} {2}", SIPHeader.SIPVersion, StatusCode, ReasonPhrase) & ControlChars.CrLf & MyBase.GetMessage()
    End Function

    ''' <summary>The words of the code's name, e.g. BusyHere gives "Busy Here".</summary>
    Private Shared Function GetReasonPhrase(ByVal status As ResponseStatusCodes) As String
        Return Text.RegularExpressions.Regex.Replace(status.ToString(), "(?<=[a-z])(?=[A-Z])", " ")
    End Function
End Class
