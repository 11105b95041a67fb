Imports System.Net

''' <summary>A request that arrived, with where it came from.</summary>
Public Class RequestReceivedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal request As SIPRequest, ByVal endPoint As IPEndPoint)
        Me.Request = request
        Me.EndPoint = endPoint
    End Sub

    Public ReadOnly Property Request As SIPRequest
    Public ReadOnly Property EndPoint As IPEndPoint
End Class

''' <summary>A final response (or a provisional one with SDP) and the transaction it answers.</summary>
Public Class ResponseReceivedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal response As SIPResponse, ByVal transaction As SIPTransaction)
        Me.Response = response
        Me.Transaction = transaction
    End Sub

    Public ReadOnly Property Response As SIPResponse
    Public ReadOnly Property Transaction As SIPTransaction
End Class

''' <summary>An SDP body that was set on a session.</summary>
Public Class SDPBodyEventArgs
    Inherits EventArgs

    Public Sub New(ByVal body As String)
        Me.Body = body
    End Sub

    Public ReadOnly Property Body As String
End Class

''' <summary>A session that was created or changed.</summary>
Public Class SessionEventArgs
    Inherits EventArgs

    Public Sub New(ByVal session As SIPSession)
        Me.Session = session
    End Sub

    Public ReadOnly Property Session As SIPSession
End Class

''' <summary>
''' An INVITE offered to the client (a new call or a re-INVITE). The handler decides: RejectCall
''' refuses it, AcceptCall takes the call to be answered later with Accept, and now answers at
''' once with AcceptBody when one is given.
''' </summary>
Public Class OfferingEventArgs
    Inherits EventArgs

    Public Enum AcceptType
        RejectCall
        AcceptCall
        now
    End Enum

    Public Sub New(ByVal request As SIPRequest)
        Me.Request = request
    End Sub

    Public ReadOnly Property Request As SIPRequest
    Public Property Accept As AcceptType = AcceptType.RejectCall
    Public Property AcceptContentType As String = "application/sdp"
    Public Property AcceptBody As String
End Class

''' <summary>
''' A REGISTER that arrived: who registers at which address, for how long. The handler sets
''' Result to the status to answer with; nobody handling it gives 404.
''' </summary>
Public Class RegisteringEventArgs
    Inherits EventArgs

    ''' <summary>The user and the address and port of the registering contact.</summary>
    Public Class ContactDetails
        Public Sub New(ByVal contact As SIPContactHeader)
            UserName = contact.Uri.UserInfo.TrimEnd("@"c)
            Address = contact.Uri.Host
            Port = If(contact.Uri.Port > 0, contact.Uri.Port, 5060)
        End Sub

        Public ReadOnly Property UserName As String
        Public ReadOnly Property Address As String
        Public ReadOnly Property Port As Integer
    End Class

    Public Sub New(ByVal request As SIPRequest)
        Me.Request = request
        Contact = New ContactDetails(request.ContactHeader)
        Dim expiresHeader As SIPHeader = request.GetHeader("Expires")
        Expires = If(request.ContactHeader.Expires, If(expiresHeader Is Nothing, Nothing, expiresHeader.Value))
    End Sub

    Public ReadOnly Property Request As SIPRequest
    Public ReadOnly Property Contact As ContactDetails
    Public ReadOnly Property Expires As String
    Public Property Result As Integer = SIPResponse.ResponseStatusCodes.NotFound
End Class
