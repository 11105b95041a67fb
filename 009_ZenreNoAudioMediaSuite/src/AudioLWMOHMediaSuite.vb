' Sends music on hold from a network source to many calls through one LWMOHStream. The stream
' starts when the count it reports reaches one on an add and stops when the count falls to zero on
' a remove. Each recipient gets the codec that best fits its remote audio offer.
Imports VelroTo.Common
Imports ZenreNo.Audio
Imports System.Net
Imports System.Timers


Public Class AudioLWMOHMediaSuite
    Inherits AudioMOH


    Private _Stream As LWMOHStream
    Private _SupportedCodecs As List(Of CodecDefinition.Codecs)
    Public Sub New(ByVal deviceName As String, ByVal source As IPAddress, ByVal supportedCodecs As List(Of CodecDefinition.Codecs), ByVal parameters As MohParameters, ByVal localIp As IPAddress)
        Log.General.WriteLine("Creating LWMOH - {0} - {1}", deviceName, source)

        _SupportedCodecs = supportedCodecs

        Log.General.WriteLine("Creating AudioLWMOHMediaSuite object with local IP {0}", localIp)

        _Stream = New LWMOHStream(deviceName, source, parameters, localIp)
    End Sub

    Public Overrides Sub AddRecipient(ByVal session As ISession)
        MyBase.AddRecipient(session)

        Dim codecDef As CodecDefinition = Helper.GetBestFitCodecDefinition(session.RemoteAudioDetails, _SupportedCodecs)
        ' AddCall returns the number of active calls after the add, so 1 means this is the first
        ' and the stream must be started.
        Dim activeCount As Integer = _Stream.AddCall(session.PhonecallSessionGuid, session.LocalAudioEndpoint, codecDef)
        'start stream on first call
        If activeCount = 1 Then
            _Stream.StartStream()
        End If
    End Sub

    Public Overrides Sub RemoveRecipient(ByVal sessionGuid As Guid)
        MyBase.RemoveRecipient(sessionGuid)

        ' When the count reaches zero the stream is stopped but kept, so a later AddRecipient can
        ' start it again.
        Dim activeCount As Integer = _Stream.RemoveCall(sessionGuid)
        'stream on last call

        If activeCount = 0 Then
            Log.General.WriteLine("{0} - stop stream", Me.ToString)
            _Stream.StopStream()
        End If
    End Sub

    Private Sub CleanUp()
        ' The stream is stopped and its reference dropped; it is not disposed here.
        If _Stream IsNot Nothing Then
            _Stream.StopStream()
            _Stream = Nothing
        End If
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        CleanUp()
        MyBase.Dispose(disposing)
    End Sub

End Class
