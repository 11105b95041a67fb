Imports System.Net
Imports System.Threading
Imports StreamCoders.Network
Imports VelroTo.Common
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite

''' <summary>The log, folders, stand-in devices and tone measure the audio tests share.</summary>
Module CallAudioKit
    Public Const Mic As String = "Line In (USB Audio CODEC)"
    Public Const Speakers As String = "Speakers (USB Audio CODEC)"

    ''' <summary>Starts the application log once, as the program does before any audio code runs, and silences the microphone.</summary>
    Sub ResetAudio()
        EnsureLog()
        StreamCoders.Wave.WaveInput.SetSource(Mic, Nothing)
    End Sub

    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "MediaSuiteTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>A device on the stand-in USB sound card, with the buffer settings 005's headset uses.</summary>
    Function NewDevice(ByVal control As Char, ByVal codecs As CodecDefinition.Codecs(), Optional ByVal recordFolder As String = Nothing) As AudioDeviceMediaSuite
        Return New AudioDeviceMediaSuite(control, "Test", Mic, 0, Speakers, 0, NewFolder(), recordFolder, TimeSpan.FromMilliseconds(100),
                                         TimeSpan.FromMilliseconds(20), TimeSpan.FromMilliseconds(50), 2, TimeSpan.FromMilliseconds(20), codecs.ToList(), Nothing)
    End Function

    Function ToSamples(ByVal pcm As Byte()) As Short()
        Dim samples(pcm.Length \ 2 - 1) As Short
        Buffer.BlockCopy(pcm, 0, samples, 0, samples.Length * 2)
        Return samples
    End Function

    ''' <summary>
    ''' The share of the audio's energy at this frequency (Goertzel), about 1 for a pure tone and 0
    ''' for none: the median over its 20 ms pieces that are not near silence, so that the gaps and
    ''' clicks of a loaded machine do not count.
    ''' </summary>
    Function ToneShare(ByVal samples As Short(), ByVal hz As Double, ByVal rate As Integer) As Double
        Dim shares As New List(Of Double)
        Dim coefficient As Double = 2 * Math.Cos(2 * Math.PI * hz / rate), n As Integer = rate \ 50
        For start As Integer = 0 To samples.Length - n Step n
            Dim s1 As Double = 0, s2 As Double = 0, energy As Double = 0
            For i As Integer = start To start + n - 1
                Dim s As Double = samples(i) + coefficient * s1 - s2
                s2 = s1
                s1 = s
                energy += CDbl(samples(i)) * samples(i)
            Next
            If energy > n * 1000000.0 Then shares.Add(2 * (s1 * s1 + s2 * s2 - coefficient * s1 * s2) / n / energy)
        Next
        shares.Sort()
        Return If(shares.Count = 0, 0, shares(shares.Count \ 2))
    End Function
End Module

''' <summary>A call as the program hands it to a device: its guids, the far end's SDP and our RTP endpoint.</summary>
Public Class TestSession
    Implements ISession

    Public Event SessionEnded As EventHandler Implements ISession.SessionEnded
    Public Event SessionUnheld As EventHandler Implements ISession.SessionUnheld
    Public Event SessionCancelled As EventHandler Implements ISession.SessionCancelled

    Public Sub New(ByVal remoteSdp As String, ByVal localPort As Integer)
        RemoteAudioDetails = remoteSdp
        LocalAudioEndpoint = New IPEndPoint(IPAddress.Loopback, localPort)
    End Sub

    Public ReadOnly Property PhonecallSessionGuid As Guid = Guid.NewGuid() Implements ISession.PhonecallSessionGuid
    Public ReadOnly Property PhonecallRecordGuid As Guid = Guid.NewGuid() Implements ISession.PhonecallRecordGuid
    Public ReadOnly Property LocalAudioDetails As String = "" Implements ISession.LocalAudioDetails
    Public ReadOnly Property RemoteAudioDetails As String Implements ISession.RemoteAudioDetails
    Public Property LocalAudioEndpoint As IPEndPoint Implements ISession.LocalAudioEndpoint
    Public ReadOnly Property Jitter As TimeSpan = TimeSpan.FromMilliseconds(20) Implements ISession.Jitter
    Public ReadOnly Property Received As Boolean Implements ISession.Received
End Class

''' <summary>
''' The far end of a call on 127.0.0.1, made of the stand-in SDK's RTP session: it keeps every
''' packet it receives and sends a tone of Hz (or silence) in 20 ms packets of its codec, in real time.
''' </summary>
Public Class RtpPeer
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly Codec As CodecDefinition
    Public ReadOnly Rate As Integer = 8000
    Public Hz As Double
    Private ReadOnly _codec As StreamCoders.SpeechCodecs
    Private ReadOnly _packets As New List(Of RTPPacket)
    Private ReadOnly _session As New RTPSession()
    Private ReadOnly _participant As RTPParticipant
    Private ReadOnly _thread As New Thread(AddressOf Send) With {.IsBackground = True}
    Private _running As Boolean = True

    ''' <summary>A peer on the port that sends to the call's port, speaking G.711 A-law, G.722 or Opus (at 8 kHz, as 005 offers it).</summary>
    Public Sub New(ByVal port As Integer, ByVal callPort As Integer, ByVal codec As CodecDefinition.Codecs)
        Me.Port = port
        Select Case codec
            Case CodecDefinition.Codecs.G711aLaw
                Me.Codec = CodecDefinition.CreateG711aCodec(RTPAVPProfile.PCMA)
                _codec = StreamCoders.SpeechCodecs.G711Alaw
            Case CodecDefinition.Codecs.G722
                Me.Codec = CodecDefinition.CreateG722Codec(RTPAVPProfile.G722)
                _codec = StreamCoders.SpeechCodecs.G722
                Rate = 16000
            Case Else
                Me.Codec = New CodecDefinition(CodecDefinition.Codecs.Opus, RTPAVPProfile.Opus, 8000, 16000, 1)
                _codec = StreamCoders.SpeechCodecs.Opus
        End Select
        _participant = New RTPParticipant(New IPEndPoint(IPAddress.Loopback, port), New IPEndPoint(IPAddress.Loopback, callPort), Nothing, Nothing)
        _session.NewRTPPacket = Function(packet, raw)
                                    SyncLock _packets
                                        _packets.Add(packet)
                                    End SyncLock
                                    Return True
                                End Function
        Dim receiver As New RTPReceiver(), sender As New RTPSender()
        _session.AddReceiver(receiver)
        _session.AddSender(sender)
        receiver.AddParticipant(_participant)
        sender.AddParticipant(_participant)
        _thread.Start()
    End Sub

    ''' <summary>The far end's SDP as 005 writes it: our codec and the fallbacks, sendrecv, at 127.0.0.1 on our port.</summary>
    Public Function Sdp() As String
        Return ZenreNo.Audio.MediaSuite.Helper.GetSDPBody(New IPEndPoint(IPAddress.Loopback, Port), CodecDefinition.SessionDirection.sendrecv, Codec)
    End Function

    Public ReadOnly Property Packets As RTPPacket()
        Get
            SyncLock _packets
                Return _packets.ToArray()
            End SyncLock
        End Get
    End Property

    ''' <summary>The audio received after the first packets, decoded in sequence order, at Rate.</summary>
    Public Function Heard(Optional ByVal skip As Integer = 5) As Short()
        Using decoder As New StreamCoders.Decoder.SpeechDecoder() With {.SampleRate = Rate}
            decoder.SetCodec(_codec)
            decoder.Init()
            Return ToSamples(Packets.Skip(skip).OrderBy(Function(p) p.SequenceNumber).SelectMany(Function(p) CType(decoder.Decode(p.DataPointer), IEnumerable(Of Byte))).ToArray())
        End Using
    End Function

    Private Sub Send()
        Using encoder As New StreamCoders.Encoder.SpeechEncoder() With {.InputSampleRate = Rate, .PayloadType = CInt(Codec.Payload), .OutputBitrate = Codec.BitRate}
            encoder.SetCodec(_codec)
            encoder.Init()
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Dim n As Long
            While _running
                Dim pcm((Rate \ 50) * 2 - 1) As Byte
                For i As Integer = 0 To pcm.Length - 1 Step 2
                    BitConverter.GetBytes(CShort(Math.Round(8000 * Math.Sin(2 * Math.PI * Hz * n / Rate)))).CopyTo(pcm, i)
                    n += 1
                Next
                Using frame As RTPFrame = encoder.EncodeToFrame(pcm)
                    _session.Send(frame)
                End Using
                Thread.Sleep(CInt(Math.Max(0, n * 1000 \ Rate - clock.ElapsedMilliseconds)))
            End While
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _running = False
        _thread.Join()
        _session.Dispose()
        _participant.Dispose()
    End Sub
End Class
