' Sends music on hold captured from a sound-card input to many calls through one MOHStream. The
' first recipient starts the capture device and then the stream; when the last is removed, the
' stream stops before capture does, so the stream is never running on a stopped input. This object
' creates the input device and disposes it on cleanup.
Imports VelroTo.Common
Imports ZenreNo.Audio
Imports ZenreNo.Audio.Interop.ASIO
Imports System.Timers


Public Class AudioMOHMediaSuite
    Inherits AudioMOH


    Private _WaveIn As SoundIn
    Private _Stream As MOHStream
    Private _PacketSize As UInt32
    Private _SupportedCodecs As List(Of CodecDefinition.Codecs)
    Public Sub New(ByVal deviceName As String, ByVal device As String, ByVal channel As Integer, ByVal packetSize As UInt32, ByVal waveInMinBufferSize As TimeSpan, ByVal waveInPrefetch As TimeSpan, ByVal supportedCodecs As List(Of CodecDefinition.Codecs), ByVal asioDriver As Asio)
        Log.General.WriteLine("Creating MOH - {0} - '{1}'({2})", deviceName, device, channel + 1)

        _SupportedCodecs = supportedCodecs

        ' A name prefixed "ASIO:" opens the rest of the name, after the five-character prefix,
        ' through the ASIO driver; any other name opens a wave device on the given channel.
        If device.StartsWith("ASIO:", StringComparison.InvariantCultureIgnoreCase) Then
            _WaveIn = New AsioIn(asioDriver, device.Substring(5))
        Else
            _WaveIn = New WaveIn(device, channel, waveInMinBufferSize)
        End If

        _Stream = New MOHStream(_WaveIn, waveInPrefetch)

        _PacketSize = packetSize

    End Sub

    Public Overrides Sub AddRecipient(ByVal session As ISession)
        MyBase.AddRecipient(session)

        Dim codecDef As CodecDefinition = Helper.GetBestFitCodecDefinition(session.RemoteAudioDetails, _SupportedCodecs)
        ' The count returned is taken after the add, so 1 marks the first recipient.
        Dim activeCount As Integer = _Stream.AddCall(session.PhonecallSessionGuid, session.LocalAudioEndpoint, codecDef)
        'start stream on first call
        If activeCount = 1 Then
            _WaveIn.Start()
            _Stream.StartStream()
        End If
    End Sub

    Public Overrides Sub RemoveRecipient(ByVal sessionGuid As Guid)
        MyBase.RemoveRecipient(sessionGuid)

        Dim activeCount As Integer = _Stream.RemoveCall(sessionGuid)
        'stream on last call

        If activeCount = 0 Then
            Log.General.WriteLine("{0} - stop stream", Me.ToString)
            ' Stop order is the reverse of the start order in AddRecipient.
            _Stream.StopStream()
            _WaveIn.Stop()
        End If
    End Sub

    Private Sub CleanUp()
        ' The stream is stopped before the input device it reads from is disposed.
        If _Stream IsNot Nothing Then
            _Stream.StopStream()
            _Stream = Nothing
        End If
        If _WaveIn IsNot Nothing Then
            _WaveIn.Dispose()
            _WaveIn = Nothing
        End If
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        CleanUp()
        MyBase.Dispose(disposing)
    End Sub

End Class
