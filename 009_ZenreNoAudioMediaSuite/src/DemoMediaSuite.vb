''' <summary>
''' Plays a demo file for each call. Each time audio starts it builds an AudioStreamFileMediaSuite
''' from the shared audio control and the codec list given at construction. It then sets the call's
''' local endpoint to the local address and the call's port, and streams demoAudio.dat from the
''' application folder.
''' </summary>
Public Class DemoMediaSuite
    Inherits Demo

    Private _SupportedCodecs As List(Of CodecDefinition.Codecs)

    Public Sub New(ByVal audioControl As AudioControl, ByVal localIp As System.Net.IPAddress, ByVal supportedCodecs As List(Of CodecDefinition.Codecs))
        MyBase.New(audioControl, localIp)
        _SupportedCodecs = supportedCodecs
    End Sub

    Protected Overrides Sub StartAudio(ByVal demoCall As Demo.DemoCall, ByVal remoteSdpBody As String)
        Static demoIds As Integer
        demoIds += 1
        demoCall.file = New AudioStreamFileMediaSuite(_AudioControl, _SupportedCodecs)
        demoCall.LocalAudioEndpoint = New System.Net.IPEndPoint(_LocalEndPoint.Address, demoCall.localPort)

        demoCall.file.StartAudio(System.IO.Path.Combine(Windows.Forms.Application.StartupPath, "demoAudio.dat"), True, demoCall)
    End Sub


End Class
