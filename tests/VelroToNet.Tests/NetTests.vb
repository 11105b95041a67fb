Imports System.Net
Imports System.Text
Imports System.Threading
Imports VelroTo.Net
Imports Xunit

Public Class TcpTests
    Public Sub New()
        ' Every test class here calls EnsureLog first, so the shared application log exists once
        ' per process before any network object is made.
        EnsureLog()
    End Sub

    <Fact>
    Public Sub ClientAndListenerExchangeDataAndReportTheDisconnect()
        Dim listener As New VelroTo.Net.TcpListener()
        Dim serverSide As VelroTo.Net.TcpClient = Nothing
        Dim accepted As New ManualResetEvent(False)
        ' NewClient is raised on another thread. The handler wraps the accepted connection, echoes
        ' each packet back, and only then signals, so serverSide is set before the test goes on.
        AddHandler listener.NewClient, Sub(sender, e)
                                           serverSide = New VelroTo.Net.TcpClient(e.Client)
                                           AddHandler serverSide.DataReceived, Sub(s, d) serverSide.SendPacket(d.Data.Reverse().ToArray())
                                           accepted.Set()
                                       End Sub
        ' Each test class uses its own fixed port (17001, 17002, …), so classes that xUnit runs in
        ' parallel do not collide.
        listener.Listen(17001)
        Try
            Using client As New VelroTo.Net.TcpClient("studio")
                Dim received As New ManualResetEvent(False), sent As New ManualResetEvent(False), disconnected As New ManualResetEvent(False)
                Dim reply As Byte() = Nothing, sentState As Object = Nothing
                AddHandler client.DataReceived, Sub(s, e)
                                                    reply = e.Data
                                                    received.Set()
                                                End Sub
                AddHandler client.DataSent, Sub(s, e)
                                                sentState = e.State
                                                sent.Set()
                                            End Sub
                AddHandler client.Disconnected, Sub(s, e) disconnected.Set()

                client.Connect(New IPEndPoint(IPAddress.Loopback, 17001))
                ' Waiting for NewClient first ensures serverSide exists before data flows and
                ' before it is closed below.
                Await(accepted, "NewClient")
                ' The state object given with the send is handed back in DataSent's arguments,
                ' which the test checks as "first".
                client.SendPacketAsync(Encoding.ASCII.GetBytes("line 1"), "first")
                ' DataSent and DataReceived are each awaited for up to five seconds. Their order
                ' here does not matter, because both events stay set once raised.
                Await(sent, "DataSent")
                Await(received, "DataReceived")
                Assert.Equal("first", sentState)
                Assert.Equal("1 enil", Encoding.ASCII.GetString(reply))

                ' Closing the accepted side from the listener's end must raise Disconnected on the
                ' connecting client.
                serverSide.Close()
                Await(disconnected, "Disconnected")
            End Using
        Finally
            ' The listener is closed in Finally, so its port is released even when an assertion
            ' fails.
            listener.Close()
        End Try
    End Sub
End Class

Public Class UdpTests
    Public Sub New()
        EnsureLog()
    End Sub

    <Fact>
    Public Sub DatagramsArriveAndSendsComplete()
        ' The receiver binds port 17002. The sender passes 0, so the system picks a free port for
        ' it.
        Using receiver As New VelroTo.Net.UdpClient(17002), sender As New VelroTo.Net.UdpClient(0)
            Dim received As New ManualResetEvent(False), sent As New ManualResetEvent(False)
            Dim data As Byte() = Nothing, sentState As Object = Nothing
            AddHandler receiver.DataReceived, Sub(s, e)
                                                  data = e.Data
                                                  received.Set()
                                              End Sub
            AddHandler sender.DataSent, Sub(s, e)
                                            sentState = e.State
                                            sent.Set()
                                        End Sub

            ' The state "datagram" travels with the send and comes back in DataSent.
            sender.SendPacketAsync({1, 2, 3}, New IPEndPoint(IPAddress.Loopback, 17002), "datagram")
            Await(sent, "DataSent")
            Await(received, "DataReceived")
            Assert.Equal("datagram", sentState)
            ' The three bytes must arrive unchanged, as one datagram.
            Assert.Equal(New Byte() {1, 2, 3}, data)
            ' LocalEndPoint reports the port the receiver bound.
            Assert.Equal(17002, receiver.LocalEndPoint.Port)
        End Using
    End Sub
End Class

Public Class StunTests
    Public Sub New()
        EnsureLog()
    End Sub

    <Fact>
    Public Sub DiscoversTheMappedAddressAndTheNatType()
        ' stund serves from a primary and an alternate loopback address on ports 13478 and 13479.
        ' Both ports must be bound before a client starts, and WaitForUdp returns the Peer, so the
        ' two waits chain.
        Using server As New Peer("/usr/sbin/stund", "-h 127.0.0.1 -a 127.0.0.2 -p 13478 -o 13479")
            ' Both waits look up the port in /proc/net/udp, so no request is sent to a server that
            ' is not yet listening.
            server.WaitForUdp(13478).WaitForUdp(13479)
            Using client As New STUNClient("localhost", 13478, IPAddress.Loopback)
                ' A client bound to loopback must see its own address as the mapped one.
                Assert.Equal(IPAddress.Loopback, client.RequestMappedAddress().Address)
                ' When the mapped address equals the local one, discovery reports Open.
                Assert.Equal(STUNClient.NatType.Open, client.Discover())
            End Using
            ' Seen from another local address the mapping differs, and the server's answer from
            ' its other address and port still arrives.
            Using client As New STUNClient("127.0.0.1", 13478, IPAddress.Parse("127.0.0.9"))
                ' This client binds a different local address than the one it contacts the server
                ' on, and discovery is expected to report FullCone.
                Assert.Equal(STUNClient.NatType.FullCone, client.Discover())
            End Using
        End Using
    End Sub
End Class

Public Class SnmpTests
    Public Sub New()
        EnsureLog()
    End Sub

    <Fact>
    Public Sub GetsValuesAndReportsAnUnknownName()
        ' The agent configuration is written to the temp folder and passed to snmpd on its command
        ' line.
        Dim config As String = Path.Combine(Path.GetTempPath(), "velroto-snmpd.conf")
        ' The contact is longer than 127 bytes (a long-form length) and not all ASCII.
        Dim contact As String = String.Concat(Enumerable.Repeat("Régie, ", 20)) & "studio desk"
        ' The config grants read-only access with community "public" from loopback and sets the
        ' location and contact values the test reads back.
        File.WriteAllText(config, "rocommunity public 127.0.0.1" & vbLf & "sysLocation Studio A" & vbLf & "sysContact " & contact & vbLf)
        ' The first token of the MemTotal line that starts with a digit is the size in kB. For
        ' example, "MemTotal:  16318464 kB" gives 16318464, which is compared with hrMemorySize.
        Dim memTotal As Integer = CInt(File.ReadAllLines("/proc/meminfo").First(Function(l) l.StartsWith("MemTotal:")).Split(" "c).First(Function(p) p.Length > 0 AndAlso Char.IsDigit(p(0))))
        Dim agent As New IPEndPoint(IPAddress.Loopback, 16161)

        ' The agent listens on loopback port 16161 with the config above. The client and the agent
        ' process are disposed together.
        Using server As New Peer("/usr/sbin/snmpd", "-f -Lo -C -c " & config & " udp:127.0.0.1:16161"), client As New SNMPClient()
            server.WaitForUdp(16161)
            ' Received is raised on another thread. The BlockingCollection hands each reply to the
            ' test, and TryTake waits up to five seconds for it.
            Dim replies As New Concurrent.BlockingCollection(Of SNMPPacket)
            AddHandler client.Received, Sub(s, e) replies.Add(e.Packet)
            Dim reply As SNMPPacket = Nothing

            ' sysLocation (a string), hrMemorySize (a four-byte integer, in kB), sysContact and
            ' hrSystemUptime (time ticks, returned in minutes)
            client.Send(New SNMPPacket("public", New Pdu(SNMPPacket.SNMPCommand.GetRequestPDU, 300,
                New VarBind(SNMPPacket.ToUid("1.3.6.1.2.1.1.6.0"), Nothing), New VarBind(SNMPPacket.ToUid("1.3.6.1.2.1.25.2.2.0"), Nothing),
                New VarBind(SNMPPacket.ToUid("1.3.6.1.2.1.1.4.0"), Nothing), New VarBind(SNMPPacket.ToUid("1.3.6.1.2.1.25.1.1.0"), Nothing))), agent)
            Assert.True(replies.TryTake(reply, 5000))
            Assert.Equal(SNMPPacket.SNMPCommand.GetResponsePDU, reply.Pdu.Type)
            ' The reply carries the request id 300, which ties it to this request.
            Assert.Equal(300, reply.Pdu.Id)
            Assert.Equal(Pdu.PduErrorStatus.noError, reply.Pdu.ErrorStatus)
            Assert.Equal("Studio A", reply.Pdu.Vars(0).Value)
            ' hrMemorySize is decoded to an Integer and must equal MemTotal, as both are in kB.
            Assert.Equal(memTotal, reply.Pdu.Vars(1).Value)
            ' The decoded value must equal the exact string, so the multi-byte characters and the
            ' longer length field both have to round-trip.
            Assert.Equal(contact, reply.Pdu.Vars(2).Value)
            ' /proc/uptime gives seconds, divided here by 60. For example, 3600.6 s gives 60.01
            ' minutes, and the reply must lie within 0.1 minute (six seconds) of that.
            Dim upMinutes As Double = Double.Parse(File.ReadAllText("/proc/uptime").Split(" "c)(0), Globalization.CultureInfo.InvariantCulture) / 60
            Assert.InRange(CDbl(reply.Pdu.Vars(3).Value), upMinutes - 0.1, upMinutes + 0.1)

            ' An OID the agent does not serve, sent with id 301, to get an error reply.
            client.Send(New SNMPPacket("public", New Pdu(SNMPPacket.SNMPCommand.GetRequestPDU, 301, New VarBind(SNMPPacket.ToUid("1.3.6.1.2.1.99.0"), Nothing))), agent)
            Assert.True(replies.TryTake(reply, 5000))
            Assert.Equal(301, reply.Pdu.Id)
            Assert.Equal(Pdu.PduErrorStatus.noSuchName, reply.Pdu.ErrorStatus)
            ' ErrorIndex 1 points at the first and only variable binding, counting from one.
            Assert.Equal(1, reply.Pdu.ErrorIndex)
            ' FromUid renders the name in dotted form with a leading dot.
            Assert.Equal(".1.3.6.1.2.1.99.0", SNMPPacket.FromUid(reply.Pdu.Vars(0).Name))
        End Using
    End Sub
End Class

Public Class TelnetTests
    Public Sub New()
        EnsureLog()
    End Sub

    <Fact>
    Public Sub RunsACommandAndTimesOutWaiting()
        ' procServ runs an interactive shell and serves it over TCP on port 12323.
        Using server As New Peer("/usr/bin/procServ", "-f -q -P 127.0.0.1:12323 /bin/sh -i")
            server.WaitForTcp(12323)
            Dim telnet As New TelnetClient(IPAddress.Loopback, 12323, 5)
            telnet.Connect()
            Try
                ' WaitFor blocks until the banner arrives, so commands are not sent before the
                ' session is up.
                telnet.WaitFor("Welcome to procServ")
                ' On a busy machine the shell behind procServ may not be reading yet, so the
                ' command is sent again until it answers.
                telnet.Timeout = 2
                For attempt As Integer = 1 To 5
                    Try
                        ' The shell expands $((6*7)), so "marker-42" can only come from the
                        ' shell's output, not from the echoed command text.
                        telnet.SendAndWait("echo marker-$((6*7))", "marker-42")
                        Exit For
                    Catch ex As TimeoutException
                        ' Timeouts from earlier attempts are swallowed and the command is retried.
                        ' Only the fifth timeout fails the test.
                        If attempt = 5 Then Throw
                    End Try
                Next
                ' The session log marks each sent line with "SENDING DATA ====> ".
                ' FindStringBetween returns the text between that marker and the next CRLF, with
                ' "none" as the fallback.
                Assert.Equal("echo marker-$((6*7))", telnet.FindStringBetween("SENDING DATA ====> ", vbCrLf, "none"))
                Assert.Contains("marker-42", telnet.SessionLog)

                telnet.Timeout = 1
                ' Timeout 1 keeps the expected failing wait short.
                Assert.Throws(Of TimeoutException)(Function() telnet.WaitFor("never printed"))
            Finally
                ' Disconnect runs in Finally, before the Peer's Using ends and procServ is killed.
                telnet.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OptionCommandsAreAnsweredNotTakenAsText()
        ' The server opens with option commands only (WILL, DO ...) and waits for the answers.
        Using server As New Peer("/usr/bin/socat", "TCP-LISTEN:12324,bind=127.0.0.1,reuseaddr,fork EXEC:""/usr/sbin/telnetd -h -E /bin/sh"",nofork")
            ' socat hands each connection to telnetd, which starts with option negotiation.
            server.WaitForTcp(12324)
            Dim telnet As New TelnetClient(IPAddress.Loopback, 12324, 5)
            telnet.Connect()
            Try
                ' The client gets a second to answer the options. Because the server sends nothing
                ' but option commands, SessionLog must still be empty, so none of those bytes
                ' count as text.
                Thread.Sleep(1000)
                Assert.Equal("", telnet.SessionLog)
            Finally
                telnet.Disconnect()
            End Try
        End Using
    End Sub
End Class

Public Class WebClientTests
    <Fact>
    Public Sub PassiveSwitchChoosesTheFtpDataConnection()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "velroto-ftp-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "schedule.txt"), "news at ten")

        ' pyftpdlib serves the folder on port 12121. Its output lists the commands it receives,
        ' prefixed "<- ", which the assertions read.
        Using server As New Peer("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 12121 -d " & folder & " -D")
            server.WaitForTcp(12121)
            ' With UsePassive False, the client must open the data connection in active mode,
            ' announced with PORT.
            Using client As New VelroTo.Net.WebClient With {.UsePassive = False}
                Assert.Equal("news at ten", client.DownloadString("ftp://127.0.0.1:12121/schedule.txt"))
            End Using
            ' The server's output is collected asynchronously, so WaitForOutput polls for it. The
            ' output is also passed as the failure message.
            Assert.True(server.WaitForOutput("<- PORT "), server.Output)
            Assert.DoesNotContain("PASV", server.Output)

            ' A client with default settings must choose passive mode, which the server logs as
            ' PASV.
            Using client As New VelroTo.Net.WebClient()
                Assert.Equal("news at ten", client.DownloadString("ftp://127.0.0.1:12121/schedule.txt"))
            End Using
            Assert.True(server.WaitForOutput("<- PASV"), server.Output)
        End Using
    End Sub
End Class
