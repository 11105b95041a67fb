Imports ZenreNo.Audio

''' <summary>
''' Plays a file into one call: a FileSendStream feeding the call's own RTP session and encoder,
''' with the codec chosen from the call's remote SDP.
''' </summary>
Public Class AudioStreamFileMediaSuite
    Inherits AudioStreamfile

    Private ReadOnly _AudioControl As AudioControl
    Private ReadOnly _SupportedCodecs As List(Of CodecDefinition.Codecs)
    Private _Stream As FileSendStream
    Private _Call As AudioDeviceCallMediaSuite

    Public Sub New(ByVal audioControl As AudioControl, ByVal supportedCodecs As List(Of CodecDefinition.Codecs))
        _AudioControl = audioControl
        _SupportedCodecs = supportedCodecs
    End Sub

    ''' <summary>
    ''' Anything this instance was playing is stopped first. The call's audio is sent from its
    ''' LocalAudioEndpoint to the endpoint in its remote SDP.
    ''' </summary>
    Public Overrides Sub StartAudio(ByVal fileName As String, ByVal playLoop As Boolean, ByVal session As ISession)
        StopAudio()
        Dim codec As CodecDefinition = _AudioControl.GetBestFitCodecDefinition(session.RemoteAudioDetails, _SupportedCodecs)
        ' The file stream works at the 48 kHz native rate, as the devices do.
        _Call = New AudioDeviceCallMediaSuite(48000, codec, session)
        _Stream = New FileSendStream(session.PhonecallSessionGuid.ToString())
        _Stream.AddCall(_Call)
        _Stream.StartStream(fileName, playLoop)
    End Sub

    Public Overrides Sub StopAudio()
        If _Stream IsNot Nothing Then
            _Stream.Dispose()
            _Stream = Nothing
        End If
        If _Call IsNot Nothing Then
            _Call.Dispose()
            _Call = Nothing
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then StopAudio()
        MyBase.Dispose(disposing)
    End Sub
End Class
