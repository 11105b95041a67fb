''' <summary>
''' Wraps SIPClient so callers do not pass authentication details to every operation. The
''' constructors build one SIPAuthenticationDetails from the account and endpoint arguments. Each
''' public operation forwards to the matching base method with that object as its first argument.
''' The first constructor chains to the second and reuses the receive endpoint as the contact
''' endpoint, and the base client gets only the receive endpoint's port. Auth is read-only and set
''' once, so every invite, registration and in-dialog request from one instance carries the same
''' identity. DoNotDisturb and ForwardTo are plain stored values that nothing in this class reads.
''' </summary>
Public Class SIPClientSimple
    Inherits SIPClient
    Public ReadOnly Auth As SIPAuthenticationDetails
    Public Sub New(receiveEndpoint As Net.IPEndPoint, sipServer As Net.IPEndPoint, displayName As String, userName As String, authId As String, _
        userDomain As String, password As String, direct As Boolean)
        ' Passing receiveEndpoint twice makes the advertised contact address equal to the local
        ' listening address; use the second constructor when they must differ.
        Me.New(receiveEndpoint, receiveEndpoint, sipServer, displayName, userName, authId, userDomain, password, direct)
    End Sub
    Public Sub New(receiveEndpoint As Net.IPEndPoint, contactEndpoint As Net.IPEndPoint, sipProxy As Net.IPEndPoint, displayName As String, userName As String, authId As String, _
        userDomain As String, password As String, direct As Boolean)
        ' Only the port reaches the base client, so the address part of receiveEndpoint has no
        ' effect here.
        MyBase.New(receiveEndpoint.Port)
        Auth = New SIPAuthenticationDetails(displayName, userName, authId, password, userDomain, sipProxy, contactEndpoint)
        ' AllowDirect is assigned after construction because the SIPAuthenticationDetails
        ' constructor takes no such argument.
        Auth.AllowDirect = direct
    End Sub
    Public Function Invite(address As String, contentType As String, body As String, transferUid As String, line As Integer, service As String) As SIPSession
        Return MyBase.Invite(Auth, address, contentType, body, transferUid, line, service)
    End Function
    Public Function Accept(session As SIPSession, contentType As String, body As String) As Boolean
        Return MyBase.Accept(Auth, session, contentType, body)
    End Function
    Public Function Cancel(session As SIPSession) As Boolean
        Return MyBase.Cancel(Auth, session)
    End Function
    Public Function Options() As SIPResponse.ResponseStatusCodes
        Return MyBase.Options(Auth)
    End Function
    Public Function Register(expiresSeconds As Integer) As SIPResponse.ResponseStatusCodes
        Return MyBase.Register(Auth, expiresSeconds)
    End Function
    Public Function Refuse(session As SIPSession) As Boolean
        Return MyBase.Refuse(Auth, session)
    End Function
    Public Function Bye(session As SIPSession) As Boolean
        Return MyBase.Bye(Auth, session)
    End Function
    Public Function ReInvite(session As SIPSession, contentType As String, body As String) As SIPResponse
        Return MyBase.ReInvite(Auth, session, contentType, body)
    End Function
    Public Function Refer(session As SIPSession, referTo As String) As Boolean
        Return MyBase.Refer(Auth, session, referTo)
    End Function

    Private _DoNotDisturb As Boolean
    Public Property DoNotDisturb As Boolean
        Get
            Return _DoNotDisturb
        End Get
        Set(value As Boolean)
            _DoNotDisturb = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so callers can compare it with "" without a
    ''' null check.
    ''' </summary>
    Private _ForwardTo As String = ""
    Public Property ForwardTo As String
        Get
            Return _ForwardTo
        End Get
        Set(value As String)
            _ForwardTo = value
        End Set
    End Property
End Class
