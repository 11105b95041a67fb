''' <summary>
''' Serializable event data describing one recording: its Guid, a Guid-to-Guid map of touched calls,
''' its time, its length and its audio format. Every field is ReadOnly and set once in the
''' constructor. The dictionary is stored by reference, so the raiser and all handlers share one
''' instance.
''' </summary>
<Serializable()> _
Public Class RecordingAvailableEventArgs
    Inherits EventArgs

    Public ReadOnly RecordingGuid As Guid
    Public ReadOnly TouchedCalls As Dictionary(Of Guid, Guid)
    Public ReadOnly RecordingTime As Date
    Public ReadOnly RecordingLength As TimeSpan

    Public ReadOnly BitRate As Integer
    Public ReadOnly SampleRate As Integer
    Public ReadOnly Channels As Integer

    Public Sub New(ByVal recordingGuid As Guid, ByVal TouchedCalls As Dictionary(Of Guid, Guid), ByVal recordingTime As Date, ByVal recordingLength As TimeSpan, ByVal bitRate As Integer, ByVal sampleRate As Integer, ByVal channels As Integer)
        Me.RecordingGuid = recordingGuid
        Me.TouchedCalls = TouchedCalls
        Me.RecordingTime = recordingTime
        Me.RecordingLength = recordingLength

        Me.BitRate = bitRate
        Me.SampleRate = sampleRate
        Me.Channels = channels
    End Sub
End Class
