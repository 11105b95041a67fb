Imports VelroTo.Common

''' <summary>
''' Dealing with SIP sessions
''' </summary>
''' <remarks></remarks>
Public Class SIPSession

    ''' <summary>
    ''' Used to indicate the request direction
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum requestDirection
        unknown
        received
        sent
    End Enum

    ''' <summary>
    ''' Creates a session from a SIP invite
    ''' </summary>
    ''' <param name="request"></param>
    ''' <param name="direction"></param>
    ''' <remarks></remarks>
    Sub New(ByVal request As SIPInviteRequest, ByVal direction As requestDirection)
        SetValues(request, direction)
    End Sub

    ''' <summary>
    ''' Set the request details after instance creation
    ''' </summary>
    ''' <param name="request"></param>
    ''' <param name="direction"></param>
    ''' <remarks></remarks>
    Public Sub SetValues(ByVal request As SIPInviteRequest, ByVal direction As requestDirection)
        _OriginalInvite = request
        _Direction = direction
    End Sub

    ''' <summary>
    ''' Holds a list of underlying dialogs that are involved in this session
    ''' </summary>
    ''' <remarks></remarks>
    Private _Dialogs As New List(Of SIPDialog)

    ''' <summary>
    ''' Used to keep track of sessions that have to expire - if not established then 
    ''' the time a large interval is usually not crucial.
    ''' </summary>
    ''' <remarks></remarks>
    Private _CreatedTime As DateTime = Now

    ''' <summary>
    ''' Used to acces the time the session was created (first invite was received)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CreatedTime() As DateTime
        Get
            Return _CreatedTime
        End Get
    End Property

    ''' <summary>
    ''' Access the dialogs (used to be able to stop dialgos if the session needs to be cancelled)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Dialogs() As List(Of SIPDialog)
        Get
            Return _Dialogs
        End Get
    End Property

    ''' <summary>
    ''' Hold the original SIP Invite message that created this invite
    ''' </summary>
    ''' <remarks></remarks>
    Private _OriginalInvite As SIPInviteRequest

    ''' <summary>
    ''' Access the original invite message
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property OriginalInvite() As SIPInviteRequest
        Get
            Return _OriginalInvite
        End Get
    End Property

    ''' <summary>
    ''' Called when the session has been cancelled (either by the other party or a timeout), for example
    ''' using the 487 response.
    ''' </summary>
    ''' <param name="reason">Client should put a fault code here, used if taking action based on why the session was cancelled</param>
    ''' <remarks></remarks>
    Public Sub OnSessionCancelled(ByVal reason As String)
        _SessionEndReason = reason
        RaiseEvent SessionCancelled(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Call this when a session has ended
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OnSessionEnded()
        RaiseEvent SessionEnded(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Raised when the session has been established and both agents have been notified and agreed on the
    ''' session parameters
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SessionEstablished As EventHandler(Of SessionEventArgs)

    ''' <summary>
    ''' Call this be informed of an establishment
    ''' </summary>
    ''' <param name="sdpBody"></param>
    ''' <remarks></remarks>
    Public Sub OnSessionEstablished(ByVal sdpBody As String)
        RaiseEvent SessionEstablished(Me, New SessionEventArgs(Me))
    End Sub

    ''' <summary>
    ''' Raised when the session is re-offered by one of the parties
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SessionReinvite As EventHandler(Of OfferingEventArgs)

    ''' <summary>
    ''' ALlow for the underlying client object to cause the session to reinvite
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub OnSessionReinvite(ByVal e As OfferingEventArgs)
        RaiseEvent SessionReinvite(Me, e)
    End Sub

    ''' <summary>
    ''' If the session represents a transfer then this is the uid to identify it, otherwise
    ''' it's empty
    ''' </summary>
    ''' <remarks></remarks>
    Private _TransferUid As String = ""

    ''' <summary>
    ''' If the session represents a transfer then this is the uid to identify it, otherwise
    ''' it's empty
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TransferUid() As String
        Get
            Return _TransferUid
        End Get
        Set(ByVal value As String)
            _TransferUid = value
        End Set
    End Property

    ''' <summary>
    ''' Access which line the call is on
    ''' </summary>
    ''' <remarks></remarks>
    Private _Line As Integer

    ''' <summary>
    ''' Which line the call is on
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Line() As Integer
        Get
            Return _Line
        End Get
        Set(ByVal value As Integer)
            _Line = value
        End Set
    End Property

    ''' <summary>
    ''' String used to identify the service this call relates to
    ''' </summary>
    ''' <remarks></remarks>
    Private _Service As String = ""

    ''' <summary>
    ''' String used to identify the service this call relates to
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Service() As String
        Get
            Return _Service
        End Get
        Set(ByVal value As String)
            _Service = value
        End Set
    End Property

    ''' <summary>
    ''' External fault code, used to pass to a status message, in real time
    ''' </summary>
    ''' <remarks></remarks>
    Private _SessionEndReason As String = ""

    ''' <summary>
    ''' The reason given when the session was cancelled
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SessionEndReason() As String
        Get
            Return _SessionEndReason
        End Get
    End Property

    ''' <summary>
    ''' Raised when the session is cancelled (by either side)
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SessionCancelled As EventHandler

    ''' <summary>
    ''' Raised when the session has ended (by either side)
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SessionEnded As EventHandler

    ''' <summary>
    ''' The SDP body that only relates to this session. Use for checking that further hold or
    ''' reinvite messages come from the correct person
    ''' </summary>
    ''' <remarks></remarks>
    Private _RemoteSDPBody As String

    ''' <summary>
    ''' If set (via OnSessionEstablished) then this is the SDP body information that was last
    ''' set as from the other party to this one
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RemoteSDPBody() As String
        Get
            Return _RemoteSDPBody
        End Get
        Set(ByVal value As String)
            Try
                If (SIPClient.SDPLog.Level >= TraceLevel.Verbose) Then
                    SIPClient.SDPLog.WriteVerbose(String.Format("{0} - Remote SDP body set;" & vbCrLf & "{1}", Me.ToString, value))
                End If
            Catch ex As Exception
                SIPClient.SDPLog.WriteError(String.Format("{0} - Remote SDP body set - {1}", Me.ToString, ex.ToString))
            End Try
            _RemoteSDPBody = value
            RaiseEvent RemoteSDPBodyChanged(Me, New SDPBodyEventArgs(_RemoteSDPBody))
        End Set
    End Property

    ''' <summary>
    ''' Detect when the SDP info changes for this session, either when it's received and set against
    ''' the session (see the OnSessionEstablished method), or when this client actually sets
    ''' </summary>
    ''' <remarks></remarks>
    Public Event RemoteSDPBodyChanged As EventHandler(Of SDPBodyEventArgs)

    ''' <summary>
    ''' The SDP body that only relates to this session. Use for checking that further hold or
    ''' reinvite messages come from the correct person
    ''' </summary>
    ''' <remarks></remarks>
    Private _LocalSDPBody As String

    ''' <summary>
    ''' If set (internally) then this is the SDP body information that we have sent to the remote party
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LocalSDPBody() As String
        Get
            Return _LocalSDPBody
        End Get
        Set(ByVal value As String)
            If (SIPClient.SDPLog.Level >= TraceLevel.Verbose) Then
                SIPClient.SDPLog.WriteVerbose(String.Format("{0} - Local SDP body set;" & vbCrLf & "{1}", Me.ToString, value))
            End If
            _LocalSDPBody = value
            RaiseEvent LocalSDPBodyChanged(Me, New SDPBodyEventArgs(_LocalSDPBody))
        End Set
    End Property

    ''' <summary>
    ''' Detect when the SDP info changes for this session for client applcation to determien when audio
    ''' details need to be changed
    ''' </summary>
    ''' <remarks></remarks>
    Public Event LocalSDPBodyChanged As EventHandler(Of SDPBodyEventArgs)

    ''' <summary>
    ''' Records the direction of the session
    ''' </summary>
    ''' <remarks></remarks>
    Private _Direction As requestDirection

    ''' <summary>
    ''' Gets the direction of this session (sent or received)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Direction() As requestDirection
        Get
            Return _Direction
        End Get
    End Property

    ''' <summary>
    ''' Display info
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' ==============================================================================
        '   Function    : ToString
        '
        ' Description   : Give us a nice display of the details listed in the remote party
        ' ==============================================================================

        If (Me.OriginalInvite Is Nothing) Then
            Return String.Format("Session (Invite not yet set)")
        Else
            Return String.Format("Session {0} ({1} > {2})", _
                                 Me.OriginalInvite.CallIdHeader.Value, _
                                 Me.OriginalInvite.FromHeader.Uri, _
                                 Me.OriginalInvite.ToHeader.Uri)
        End If

    End Function

End Class
