' Defines what a call session exposes: events for when it ends, is taken off hold or is cancelled,
' two GUIDs, audio descriptions, a settable local endpoint, jitter and a received flag.
Imports System.Net

Public Interface ISession
	Event SessionEnded As EventHandler
	Event SessionUnheld As EventHandler
	Event SessionCancelled As EventHandler

	ReadOnly Property PhonecallSessionGuid As Guid ' A guid 
	ReadOnly Property PhonecallRecordGuid As Guid ' A guid 
	ReadOnly Property LocalAudioDetails As String
	ReadOnly Property RemoteAudioDetails As String
	Property LocalAudioEndpoint As IPEndPoint
	ReadOnly Property Jitter As TimeSpan
	ReadOnly Property Received As Boolean
	
End Interface
