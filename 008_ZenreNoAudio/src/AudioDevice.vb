''' <summary>
''' Abstract base for one audio endpoint that carries call audio. Derived classes start and stop
''' audio per session, associate calls and start manual recording. This base raises the dial,
''' hang-up, endpoint-change, recording, availability and level events for them through protected On
''' helpers. Availability is cached in a field that starts True and changes only through
''' OnAvailableChange.
''' </summary>
Public MustInherit Class AudioDevice
    Implements IDisposable

#Region "Public Methods"

    Public MustOverride Sub StartAudio(ByVal phonecall As ISession)

    Public MustOverride Sub StopAudio(ByVal phonecallGuid As System.Guid)

    Public MustOverride Sub AssociateCall(ByVal phonecall As ISession)

    Public MustOverride Sub StartRecordingManual()

    Public MustOverride Function HasCall(ByVal phonecallGuid As System.Guid) As Boolean

#End Region

#Region "Events"
    Public Event RecordingAvailable As EventHandler(Of RecordingAvailableEventArgs)
    Public Event Dial As EventHandler(Of DialEventArgs)
    Public Event HangUp As EventHandler(Of SessionEventArgs)
    Public Event LocalAudioEndpointChanged As EventHandler(Of EndPointChangedEventArgs)

    Protected Sub OnDial(ByVal number As String)
        RaiseEvent Dial(Me, New DialEventArgs(number))
    End Sub

    Protected Sub OnHangup(ByVal phonecall As ISession)
        ' Handlers receive only the session's Guid, not the session itself; a Nothing phonecall
        ' fails here before any event is raised.
        RaiseEvent HangUp(Me, New SessionEventArgs(phonecall.PhonecallSessionGuid))
    End Sub

    Protected Sub OnLocalAudioEndpointChanged(ByVal oldEndpoint As System.Net.IPEndPoint, ByVal newEndpoint As System.Net.IPEndPoint)
        RaiseEvent LocalAudioEndpointChanged(Me, New EndPointChangedEventArgs(oldEndpoint, newEndpoint))
    End Sub

    Protected Sub OnRecordingAvailableChange(ByVal recordingGuid As System.Guid, ByVal touchedCalls As Generic.Dictionary(Of Guid, Guid), ByVal recordingTime As Date, ByVal recordingLength As TimeSpan, _
                                             ByVal bitRate As Integer, ByVal sampleRate As Integer, ByVal channels As Integer)
        ' After the null check, the dictionary is copied into a new one, so later changes by the
        ' caller do not reach handlers holding the event args.
        If touchedCalls Is Nothing Then Throw New ArgumentNullException("touchedCalls")
        RaiseEvent RecordingAvailable(Me, New RecordingAvailableEventArgs(recordingGuid, New Generic.Dictionary(Of Guid, Guid)(touchedCalls), recordingTime, recordingLength, bitRate, sampleRate, channels))
    End Sub

    ''' <summary>
    ''' CallRinging and DialFailed do nothing here; derived classes override them to react.
    ''' </summary>
    Public Overridable Sub CallRinging(ByVal Phonecall As ISession)
    End Sub

    Public Overridable Sub DialFailed(ByVal e As System.EventArgs)
    End Sub
#End Region

#Region "Availability Handling"


    Public Event AvailabiltyChanged As EventHandler
    ''' <summary>
    ''' The field is set before the event is raised, so handlers reading Available see the new
    ''' value. The event is raised even when the value has not changed.
    ''' </summary>
    Protected Sub OnAvailableChange(ByVal available As Boolean)
        _Available = available
        RaiseEvent AvailabiltyChanged(Me, EventArgs.Empty)
    End Sub

    Public ReadOnly Property Available() As Boolean
        Get
            Return _Available
        End Get
    End Property
    Private _Available As Boolean = True

#End Region

#Region "Output Meters"

    Public Event WaveInLevel As EventHandler(Of WaveLevelEventArgs)
    Public Event WaveOutLevel As EventHandler(Of WaveLevelEventArgs)

    Protected Sub OnWaveInLevel(ByVal e As WaveLevelEventArgs)
        RaiseEvent WaveInLevel(Me, e)
    End Sub

    Protected Sub OnWaveOutLevel(ByVal e As WaveLevelEventArgs)
        RaiseEvent WaveOutLevel(Me, e)
    End Sub


#End Region

#Region "Recorded audio"

    Public MustOverride ReadOnly Property PlaybackSoundCard() As String
    Public MustOverride ReadOnly Property PlaybackSoundCardChannel() As Integer

#End Region

#Region "Debug Audio Recording"

    Public MustOverride Property OutputDebugAudio() As Boolean
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' As in the other bases, only the flag is set here; cleanup belongs in derived overrides.
        If Not Me.disposedValue Then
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
