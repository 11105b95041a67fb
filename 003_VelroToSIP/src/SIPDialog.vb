''' <summary>
''' Holds one SIP dialog: the local and remote parties, the target URI and route set used to address
''' in-dialog requests, the Call-ID, and a CSeq counter seeded from the request that created the
''' dialog. In-dialog request classes call GetNextSequenceNumber so that each new request gets the
''' next number. Setting State raises StateChanged. Two auto-reset events let one thread block in
''' WaitForAck or WaitForNotify while the receiving side hands the message over through AckReceived
''' or NotiyReceived. Calling ClearAck before a new wait discards an earlier signal that was never
''' consumed.
''' </summary>
Public Class SIPDialog

    Private fRemoteRecipient As SIPContactHeader
    Private fLocalRecipient As SIPContactHeader
    Private fTargetUri As Uri
    Private fRoutes As List(Of SIPHeader)
    Private fCallId As String
    Private fRequest As SIPRequest
    ''' <summary>
    ''' Nothing in this class adds to this list; callers fill it through the Transactions property.
    ''' </summary>
    Private fTransactions As New List(Of SIPTransaction)()
    Private fState As DialogState
    Public Event StateChanged As EventHandler

    Friend Sub New(ByVal request As SIPRequest, ByVal state As DialogState, ByVal initialTransaction As SIPTransaction, ByVal localRecipient As SIPContactHeader, ByVal remoteRecipient As SIPContactHeader, ByVal contact As SIPContactHeader)
        fLocalRecipient = localRecipient
        fRemoteRecipient = remoteRecipient
        ' The remote target comes from the Contact header's URI, not from the remote party's To or
        ' From URI.
        fTargetUri = contact.Uri
        fCallId = request.CallIdHeader.Value
        ' Seeded from the creating request's CSeq, so if that request used 1, the first
        ' GetNextSequenceNumber returns 2.
        fSequenceNumber = request.CSeqHeader.Sequence
        fRequest = request
        fState = state
    End Sub

    Private fSequenceNumber As Integer
    ''' <summary>
    ''' This increments the counter and then returns it without locking; a seed of 5 yields 6, then
    ''' 7.
    ''' </summary>
    Public Function GetNextSequenceNumber() As Integer
        fSequenceNumber += 1
        Return fSequenceNumber
    End Function
    Public ReadOnly Property Transactions() As List(Of SIPTransaction)
        Get
            Return Me.fTransactions
        End Get
    End Property
    Public Property State() As DialogState
        Get
            Return fState
        End Get
        Set(ByVal value As DialogState)
            fState = value
            OnStateChanged()
        End Set
    End Property
    Public ReadOnly Property Request() As SIPRequest
        Get
            Return fRequest
        End Get
    End Property
    Public ReadOnly Property LocalRecipient() As SIPContactHeader
        Get
            Return fLocalRecipient
        End Get
    End Property
    Public Property RemoteRecipient() As SIPContactHeader
        Get
            Return Me.fRemoteRecipient
        End Get
        Set(ByVal value As SIPContactHeader)
            fRemoteRecipient = value
        End Set
    End Property
    Public Property TargetUri() As Uri
        Get
            Return Me.fTargetUri
        End Get
        Set(ByVal value As Uri)
            fTargetUri = value
        End Set
    End Property
    Public Property Routes() As List(Of SIPHeader)
        Get
            Return Me.fRoutes
        End Get
        Set(ByVal value As List(Of SIPHeader))
            fRoutes = value
        End Set
    End Property
    Public ReadOnly Property CallId() As String
        Get
            Return fCallId
        End Get
    End Property
    Protected Sub OnStateChanged()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Public Enum DialogState
        early
        established
    End Enum


    Private AckTriggered As New Threading.AutoResetEvent(False)
    Private fAckReceived As SIPAckRequest
    Public Sub ClearAck()
        AckTriggered.Reset()
        fAckReceived = Nothing
    End Sub
    Public Function WaitForAck() As SIPAckRequest
        ' Waits at most 2000 ms and returns Nothing on timeout; the auto-reset event clears on a
        ' successful wait, so one AckReceived releases one waiter.
        If AckTriggered.WaitOne(2000, False) Then
            Return fAckReceived
        End If
        Return Nothing
    End Function


    Private NotifyTriggered As New Threading.AutoResetEvent(False)
    Private NotifyReceived As SIPRequest
    Public Function WaitForNotify(timeout As TimeSpan) As SIPRequest
        If NotifyTriggered.WaitOne(timeout, False) Then
            Return NotifyReceived
        End If
        Return Nothing
    End Function
    Public Sub AckReceived(ByVal ack As SIPAckRequest)
        ' The message is stored before Set so the released waiter reads it.
        fAckReceived = ack
        AckTriggered.Set()
    End Sub
    Public Sub NotiyReceived(ByVal notify As SIPRequest)
        NotifyReceived = notify
        NotifyTriggered.Set()
    End Sub


End Class
