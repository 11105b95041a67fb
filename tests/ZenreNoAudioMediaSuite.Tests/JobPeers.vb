Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports VelroTo.Common
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite

''' <summary>The log, the audio control and the far ends that the back-end jobs are run against.</summary>
Module JobPeers
    ''' <summary>The codecs the jobs are given: G.711 u-law and A-law.</summary>
    Public ReadOnly G711 As New List(Of CodecDefinition.Codecs) From {CodecDefinition.Codecs.G711uLaw, CodecDefinition.Codecs.G711aLaw}

    ''' <summary>An audio control on loopback with RTP ports from the given range (PCMU, 20 ms packets, no ASIO).</summary>
    Function NewControl(ByVal lowPort As Integer) As AudioControlMediaSuite
        EnsureLog()
        Return New AudioControlMediaSuite(lowPort, lowPort + 98, RTPAVPProfile.PCMU, 20, IPAddress.Loopback, TimeSpan.FromMilliseconds(200),
                                          TimeSpan.FromMilliseconds(40), TimeSpan.FromMilliseconds(20), 10, TimeSpan.FromMilliseconds(40), Nothing, 0, False)
    End Function

    ''' <summary>The SDP a far end offers: one G.711 codec (0 PCMU or 8 PCMA) on a loopback port.</summary>
    Function FarEndSdp(ByVal port As Integer, Optional ByVal payload As Integer = 0) As String
        Return String.Format("v=0{0}o=peer 1 1 IN IP4 127.0.0.1{0}s=-{0}c=IN IP4 127.0.0.1{0}t=0 0{0}m=audio {1} RTP/AVP {2}{0}a=rtpmap:{2} {3}/8000{0}",
                             vbCrLf, port, payload, If(payload = 8, "PCMA", "PCMU"))
    End Function

    ''' <summary>Waits for the condition, ten seconds unless told.</summary>
    Sub WaitUntil(ByVal condition As Func(Of Boolean), ByVal what As String, Optional ByVal seconds As Integer = 10)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            If watch.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException(what)
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>demoAudio.dat beside the program (Application.StartupPath): under the test runner, the SDK's test host.</summary>
    Function DemoFileBesideProgram() As String
        Dim shipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demoAudio.dat")
        Dim besideProgram As String = Path.Combine(Windows.Forms.Application.StartupPath, "demoAudio.dat")
        If Not File.Exists(besideProgram) OrElse Not File.ReadAllBytes(besideProgram).SequenceEqual(File.ReadAllBytes(shipped)) Then File.Copy(shipped, besideProgram, True)
        Return besideProgram
    End Function

    ''' <summary>sipp running one call of the scenario on the port; it calls the callee port when one is given.</summary>
    Function SippPeer(ByVal scenario As String, ByVal port As Integer, Optional ByVal callee As Integer = 0) As Peer
        Dim scenarioFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scenarios", scenario)
        Dim remote As String = If(callee > 0, "127.0.0.1:" & callee & " ", "")
        Return New Peer("/bin/sh", String.Format("-c ""exec /usr/bin/sipp {0}-sf {1} -i 127.0.0.1 -p {2} -m 1 -s Demo -nostdin -timeout 30s > /dev/null""",
                                                 remote, scenarioFile, port)).WaitForUdp(port)
    End Function

    ''' <summary>Zero crossings per second of 16-bit samples at the rate: about twice a tone's frequency.</summary>
    Function Crossings(ByVal samples As Short(), ByVal rate As Integer) As Double
        Dim count As Integer = 0
        For i As Integer = 1 To samples.Length - 1
            If (samples(i - 1) < 0) <> (samples(i) < 0) Then count += 1
        Next
        Return count * rate / samples.Length
    End Function
End Module

''' <summary>A call as the program hands it to the back end: its guid, local RTP endpoint and the far end's SDP.</summary>
Public Class JobCall
    Implements ISession

    Public Sub New(ByVal localEndpoint As IPEndPoint, ByVal remoteSdp As String)
        LocalAudioEndpoint = localEndpoint
        RemoteAudioDetails = remoteSdp
        PhonecallRecordGuid = PhonecallSessionGuid
    End Sub

    Public Event SessionEnded As EventHandler Implements ISession.SessionEnded
    Public Event SessionUnheld As EventHandler Implements ISession.SessionUnheld
    Public Event SessionCancelled As EventHandler Implements ISession.SessionCancelled

    ''' <summary>The far end hangs up.</summary>
    Public Sub EndCall()
        RaiseEvent SessionEnded(Me, EventArgs.Empty)
    End Sub

    Public ReadOnly Property PhonecallSessionGuid As Guid = Guid.NewGuid() Implements ISession.PhonecallSessionGuid
    Public ReadOnly Property PhonecallRecordGuid As Guid Implements ISession.PhonecallRecordGuid
    Public ReadOnly Property LocalAudioDetails As String Implements ISession.LocalAudioDetails
    Public ReadOnly Property RemoteAudioDetails As String Implements ISession.RemoteAudioDetails
    Public Property LocalAudioEndpoint As IPEndPoint Implements ISession.LocalAudioEndpoint
    Public ReadOnly Property Jitter As TimeSpan = TimeSpan.FromMilliseconds(20) Implements ISession.Jitter
    Public ReadOnly Property Received As Boolean = True Implements ISession.Received
End Class

''' <summary>The far end's RTP port: keeps each packet that arrives (12-byte header, no CSRCs).</summary>
Public Class RtpSink
    Implements IDisposable

    Private ReadOnly _Socket As UdpClient
    Public ReadOnly Packets As New ConcurrentQueue(Of Byte())

    Public Sub New(ByVal port As Integer)
        _Socket = New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        Dim receiver As New Thread(Sub()
                                       Try
                                           While True
                                               Dim from As IPEndPoint = Nothing
                                               Packets.Enqueue(_Socket.Receive(from))
                                           End While
                                       Catch ex As Exception
                                       End Try
                                   End Sub) With {.IsBackground = True}
        receiver.Start()
    End Sub

    ''' <summary>Drops what has arrived so far.</summary>
    Public Sub Clear()
        Dim packet As Byte() = Nothing
        While Packets.TryDequeue(packet)
        End While
    End Sub

    ''' <summary>True when nothing more arrives once what is under way has come in.</summary>
    Public Function Quiet() As Boolean
        Thread.Sleep(100)
        Clear()
        Thread.Sleep(300)
        Return Packets.IsEmpty
    End Function

    ''' <summary>The G.711 payloads that have arrived, decoded to 16-bit samples (payload type 8 A-law, else u-law).</summary>
    Public Function Samples() As Short()
        Return Packets.ToArray().SelectMany(Function(p) p.Skip(12).Select(Function(b) If((p(1) And 127) = 8, NAudio.Codecs.ALawDecoder.ALawToLinearSample(b), NAudio.Codecs.MuLawDecoder.MuLawToLinearSample(b)))).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Socket.Close()
    End Sub
End Class

''' <summary>
''' A Livewire source: RTP (payload 96) of 24-bit big-endian stereo at 48 kHz, 5 ms a packet, sent
''' to a channel's multicast group on port 5004 over loopback; one tone on each channel.
''' </summary>
Public Class LivewireFeed
    Implements IDisposable

    Private _Running As Boolean = True
    Private ReadOnly _Thread As Thread

    Shared Sub New()
        ' Multicast for the Livewire ranges goes over loopback (this sets the route; needs root).
        Using route As Process = Process.Start(New ProcessStartInfo("ip", "route replace 239.192.0.0/15 dev lo") With {.UseShellExecute = False})
            route.WaitForExit()
        End Using
    End Sub

    Public Sub New(ByVal group As IPAddress, ByVal leftHz As Double, ByVal rightHz As Double)
        _Thread = New Thread(Sub() Send(group, leftHz, rightHz)) With {.IsBackground = True}
        _Thread.Start()
    End Sub

    Private Sub Send(ByVal group As IPAddress, ByVal leftHz As Double, ByVal rightHz As Double)
        Using socket As New UdpClient()
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Dim sequence As Integer = 0
            While _Running
                Dim packet(12 + 240 * 6 - 1) As Byte
                packet(0) = &H80
                packet(1) = 96
                packet(2) = CByte((sequence >> 8) And 255)
                packet(3) = CByte(sequence And 255)
                Array.Copy(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(sequence * 240)), 0, packet, 4, 4)
                packet(11) = 7
                For i As Integer = 0 To 479
                    Dim value As Integer = CInt(4000000 * Math.Sin(2 * Math.PI * If(i Mod 2 = 0, leftHz, rightHz) * (sequence * 240.0 + i \ 2) / 48000))
                    Array.Copy(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(value)), 1, packet, 12 + 3 * i, 3)
                Next
                socket.Send(packet, packet.Length, New IPEndPoint(group, 5004))
                sequence += 1
                Dim due As Double = sequence * 5 - clock.Elapsed.TotalMilliseconds
                If due >= 1 Then Thread.Sleep(CInt(due))
            End While
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Running = False
        _Thread.Join()
    End Sub
End Class
