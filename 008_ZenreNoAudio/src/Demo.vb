' Runs a scripted SIP endpoint that places calls and answers incoming ones, leaving audio playback
' to a subclass through StartAudio. A SIPClientSimple bound to the local address on port 5062
' sends to port 5061 on the same address. Every session it creates is hooked to the handlers here
' and recorded in _PlayFiles with a DemoCall holding its RTP port and audio file. A one-second
' timer answers received calls still in the early dialog state after three seconds, establishment
' passes the remote SDP to StartAudio, a re-INVITE restarts the audio, and cancel or end frees the
' port and file.
Imports VelroTo.Common
Imports VelroTo.SIP
Imports System.IO
Imports System.Windows.Forms

Public MustInherit Class Demo
	Implements IDisposable

	Private WithEvents _DummyClient As SIPClientSimple

	''' <summary>
	''' Per-call state exposed to the audio layer as an ISession; direction and SDP bodies are read
	''' live from the wrapped SIPSession, while jitter is fixed at 20 ms and the record GUID is
	''' always empty.
	''' </summary>
	Protected Class DemoCall
		Implements ISession

		Public session As SIPSession
		Public file As AudioStreamfile
		''' <summary>
		''' RTP port taken from AudioControl.RtpPorts for this call; 0 means none is held yet, and
		''' RemoveSession and Close pass this value back to FreePort.
		''' </summary>
		Public localPort As Integer

		Public Sub New(ByVal session As SIPSession, ByVal localPort As Integer)
			Me.session = session
			Me.localPort = localPort
		End Sub

		Public ReadOnly Property Received() As Boolean Implements ISession.Received
			Get
				Return Me.session.Direction = SIPSession.requestDirection.Received
			End Get
		End Property
		Public ReadOnly Property Jitter() As System.TimeSpan Implements ISession.Jitter
			Get
				Return TimeSpan.FromMilliseconds(20)
			End Get
		End Property
		Public ReadOnly Property LocalAudioDetails() As String Implements ISession.LocalAudioDetails
			Get
				Return Me.session.LocalSDPBody
			End Get
		End Property
		Private _LocalAudioEndpoint As Net.IPEndPoint
		Public Property LocalAudioEndpoint() As System.Net.IPEndPoint Implements ISession.LocalAudioEndpoint
			Get
				Return Me._LocalAudioEndpoint
			End Get
			Set(ByVal value As Net.IPEndPoint)
				Me._LocalAudioEndpoint = value
			End Set
		End Property
		Public ReadOnly Property PhonecallRecordGuid() As System.Guid Implements ISession.PhonecallRecordGuid
			Get
				Return Guid.Empty
			End Get
		End Property

		''' <summary>
		''' Generated once per DemoCall, so PhonecallSessionGuid stays the same for the life of the
		''' call.
		''' </summary>
		Private _Guid As Guid = Guid.NewGuid()
		Public ReadOnly Property PhonecallSessionGuid() As System.Guid Implements ISession.PhonecallSessionGuid
			Get
				Return Me._Guid
			End Get
		End Property
		Public ReadOnly Property RemoteAudioDetails() As String Implements ISession.RemoteAudioDetails
			Get
				Return Me.session.RemoteSDPBody
			End Get
		End Property

		Public Event SessionCancelled(ByVal sender As Object, ByVal e As System.EventArgs) Implements ISession.SessionCancelled
		Public Event SessionEnded(ByVal sender As Object, ByVal e As System.EventArgs) Implements ISession.SessionEnded
		Public Event SessionUnheld(ByVal sender As Object, ByVal e As System.EventArgs) Implements ISession.SessionUnheld
	End Class

	''' <summary>
	''' Keyed by the SIPSession object; entries are added in SessionCreated and removed only in
	''' RemoveSession or Close, and the handlers index it directly, so a session missing here raises
	''' KeyNotFoundException inside them.
	''' </summary>
	Protected _PlayFiles As New Generic.Dictionary(Of SIPSession, DemoCall)
	Protected ReadOnly _LocalEndPoint As Net.IPEndPoint

	Private WithEvents _Timer As New Timers.Timer(1000)

	Protected _AudioControl As AudioControl

    Public Sub New(ByVal audioControl As AudioControl, ByVal localIp As Net.IPAddress)
        Me._AudioControl = audioControl
        Me._LocalEndPoint = New Net.IPEndPoint(localIp, 5062)

        ' Listens on 5062 and sends to 5061 on the same address; Invite and Accept below go
        ' through this client.
        Me._DummyClient = New SIPClientSimple(Me._LocalEndPoint, New Net.IPEndPoint(localIp, 5061), "Demo", "00441632960000", "00441632960000", (localIp.ToString & ":5061"), "", False)

        Me._Timer.Start()
    End Sub

    Public Sub MakeCall(ByVal number As String)
        ' The port is reserved before the INVITE because the SDP offer must name it; each failure
        ' path below returns it to the pool.
        Dim p As Integer = Me._AudioControl.RtpPorts.GetPort("Demo MakeCall")
        Dim c As SIPSession
        Try
            c = Me._DummyClient.Invite("Demo", "application/sdp", Me._AudioControl.GetSDPBody(New Net.IPEndPoint(Me._LocalEndPoint.Address, p), CodecDefinition.SessionDirection.sendrecv, Me._AudioControl.DefaultCodec), "", 0, "")

            If (c Is Nothing) Then
                Me._AudioControl.RtpPorts.FreePort("Demo MakeCall - no response", p)
                p = 0
            Else
                Dim s As DemoCall = Nothing
				' If SessionCreated has already added this session, recording the port here lets
				' RemoveSession and Close free it later.
				If (Me._PlayFiles.TryGetValue(c, s)) Then
                    s.localPort = p
                End If
            End If
        Catch ex As Exception
            Me._AudioControl.RtpPorts.FreePort("Demo MakeCall error", p)
            Log.General.WriteError("Demo.MakeCall - {0}", ex.ToString)
        End Try
	End Sub

	Protected MustOverride Sub StartAudio(ByVal demoCall As DemoCall, ByVal remoteSdpBody As String)

	Protected Sub OnSessionEstablished(ByVal sender As Object, ByVal e As VelroTo.SIP.SessionEventArgs)
		' The subclass receives the remote SDP so it can set up audio toward the far end.
		Dim s As DemoCall = Me._PlayFiles(e.Session)

        Me.StartAudio(s, e.Session.RemoteSDPBody)
	End Sub

	Protected Sub OnSessionReinvite(ByVal sender As Object, ByVal e As VelroTo.SIP.OfferingEventArgs)
		Try
			' The re-INVITE is raised by the session itself, so sender is the SIPSession key.
			Dim session As SIPSession = sender
			Dim demoCall As DemoCall = Me._PlayFiles(session)

			' Only a call whose audio file the subclass has already set is answered; otherwise the
			' accept fields are left unset and a warning is logged.
			If (Not demoCall.file Is Nothing) Then
				demoCall.file.StopAudio()
				demoCall.file.StartAudio(Path.Combine(Application.StartupPath(), "demoAudio.dat"), True, demoCall)

				e.Accept = OfferingEventArgs.AcceptType.now
				e.AcceptContentType = "application/sdp"
				' The answer reuses the call's existing localPort, so the RTP port stays the same
				' across the re-INVITE.
				e.AcceptBody = Me._AudioControl.GetSDPBody(New Net.IPEndPoint(Me._LocalEndPoint.Address, demoCall.localPort), CodecDefinition.SessionDirection.sendrecv, Me._AudioControl.DefaultCodec)
			Else
				Log.General.WriteWarning("Demo - not reinviting - demoCall.file is nothing")
			End If
		Catch ex As Exception
			Log.General.WriteError(ex.ToString)
		End Try
	End Sub

	Private Sub _DummyClient_Offering(ByVal sender As Object, ByVal e As VelroTo.SIP.OfferingEventArgs) Handles _DummyClient.Offering
		e.Accept = OfferingEventArgs.AcceptType.now
	End Sub

	Private Sub _DummyClient_SessionCreated(ByVal sender As Object, ByVal e As VelroTo.SIP.SessionEventArgs) Handles _DummyClient.SessionCreated
		' Hooks every new session, whichever direction, so establishment, re-INVITE and teardown
		' reach this class; RemoveSession unhooks the same four handlers.
		AddHandler e.Session.SessionEstablished, AddressOf OnSessionEstablished
		AddHandler e.Session.SessionCancelled, AddressOf OnSessionCancelled
		AddHandler e.Session.SessionEnded, AddressOf OnSessionEnded
		AddHandler e.Session.SessionReinvite, AddressOf OnSessionReinvite

		If (e.Session.Direction = SIPSession.requestDirection.Received) Then
			' Port stays 0 here; it is set later by MakeCall for outgoing calls or by the timer
			' when an incoming call is answered.
			Me._PlayFiles.Add(e.Session, New DemoCall(e.Session, 0))
		Else
            Me._PlayFiles.Add(e.Session, New DemoCall(e.Session, 0))
		End If
	End Sub

	Private Sub OnSessionCancelled(ByVal sender As Object, ByVal e As EventArgs)
		Me.RemoveSession(sender)
	End Sub
	Private Sub OnSessionEnded(ByVal sender As Object, ByVal e As EventArgs)
		Me.RemoveSession(sender)
	End Sub

	Private Sub RemoveSession(ByVal session As SIPSession)
		Dim demoCall As DemoCall = Me._PlayFiles(session)

		' The audio file is disposed before its port is freed and the entry removed.
		If (Not demoCall.file Is Nothing) Then
			demoCall.file.Dispose()
			demoCall.file = Nothing
		End If
		Me._AudioControl.RtpPorts.FreePort("Demo RemoveSession", demoCall.localPort)

		Me._PlayFiles.Remove(session)

		RemoveHandler session.SessionEstablished, AddressOf OnSessionEstablished
		RemoveHandler session.SessionCancelled, AddressOf OnSessionCancelled
		RemoveHandler session.SessionEnded, AddressOf OnSessionEnded
		RemoveHandler session.SessionReinvite, AddressOf OnSessionReinvite

        Log.General.WriteLine("Demo RemoveSession")
    End Sub

	Private Sub _Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _Timer.Elapsed
		' Stopping first keeps ticks from overlapping while calls are being accepted; Finally
		' restarts the timer even after an error.
		Me._Timer.Stop()

		Try
			' The values are copied into an array so the loop is unaffected if session events add
			' or remove entries meanwhile; with no calls the array is empty and nothing happens.
			Dim s(Me._PlayFiles.Count - 1) As DemoCall
			Me._PlayFiles.Values.CopyTo(s, 0)

			Dim demoCall As DemoCall
			For Each demoCall In s
				If (demoCall.session.Direction = SIPSession.requestDirection.Received AndAlso demoCall.session.Dialogs(0).State = SIPDialog.DialogState.early) Then
					' Example: a call received at 10.0 s is still ringing on the ticks at 11 and
					' 13 s, and is answered on the first tick after 13.0 s, more than three
					' seconds after it was created.
					If (Now() - demoCall.session.CreatedTime).TotalSeconds > 3 Then
						demoCall.localPort = Me._AudioControl.RtpPorts.GetPort("Demo timed answer")
						If (Me._DummyClient.Accept(demoCall.session, "application/sdp", Me._AudioControl.GetSDPBody(New Net.IPEndPoint(Me._LocalEndPoint.Address, demoCall.localPort), CodecDefinition.SessionDirection.sendrecv, Me._AudioControl.DefaultCodec)) = False) Then
							' If Accept reports failure the port goes back to the pool and
							' localPort returns to 0, so a later tick can try again while the
							' dialog is still early.
							Me._AudioControl.RtpPorts.FreePort("Demo timed answer failed", demoCall.localPort)
							demoCall.localPort = 0
						End If
					End If
				End If
			Next
		Catch ex As Exception
			Log.General.WriteError("Demo.Timer - {0}", ex.ToString)
		Finally
			Me._Timer.Start()
		End Try
	End Sub

	Public Sub Close()
		' The timer is stopped and disposed first so no tick answers calls during teardown.
		Me._Timer.Stop()
		Me._Timer.Dispose()

		If (Not Me._DummyClient Is Nothing) Then
			Me._DummyClient.Close()
		End If

		Dim i As DemoCall
		' Releases each tracked call's file and port, then empties the dictionary in one step.
		For Each i In Me._PlayFiles.Values
			If (Not i.file Is Nothing) Then i.file.Dispose()
			Me._AudioControl.RtpPorts.FreePort("Demo close", i.localPort)
		Next
		Me._PlayFiles.Clear()
	End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean 'To detect redundant calls

    'IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes a repeated Dispose skip Close; a false disposing argument skips it
        ' too.
        If Not Me.disposedValue Then
            If disposing Then
                Me.Close()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
