Imports System.Collections.Concurrent
Imports System.Net
Imports System.Threading
Imports VelroTo.SIP
Imports Xunit

''' <summary>The account, the SDP and the sipp command line the SIP tests share.</summary>
Module SipTest
    ''' <summary>
    ''' The SDP offers audio on port 7000 with payload 8, PCMA at 8000 Hz. The hold tests build
    ''' variants by replacing the rtpmap line with a direction attribute.
    ''' </summary>
    Public Const Offer As String = "v=0" & vbCrLf & "o=screener 1 1 IN IP4 127.0.0.1" & vbCrLf & "s=-" & vbCrLf & "c=IN IP4 127.0.0.1" & vbCrLf &
                                   "t=0 0" & vbCrLf & "m=audio 7000 RTP/AVP 8" & vbCrLf & "a=rtpmap:8 PCMA/8000" & vbCrLf

    ''' <summary>Our account on the local port, with the peer's port as the proxy.</summary>
    Sub New()
        ' The test runner keeps pool threads busy; the UDP receive callbacks must not queue behind them.
        ThreadPool.SetMinThreads(32, 32)
    End Sub

    ''' <summary>
    ''' Both end points are on loopback, and the local port matches the one given to that test's
    ''' SIPClient, so requests go straight to sipp.
    ''' </summary>
    Function Account(ByVal localPort As Integer, ByVal peerPort As Integer) As SIPAuthenticationDetails
        Return New SIPAuthenticationDetails("Screener", "screener", "screener", "on-air", "127.0.0.1",
                                            New IPEndPoint(IPAddress.Loopback, peerPort), New IPEndPoint(IPAddress.Loopback, localPort))
    End Function

    ''' <summary>sipp running one call of the scenario on the port; it calls the callee port when one is given.</summary>
    Function Sipp(ByVal scenario As String, ByVal port As Integer, Optional ByVal callee As Integer = 0) As Peer
        ' Scenario files are looked up in a scenarios folder beside the test assembly.
        Dim scenarioFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scenarios", scenario)
        ' With a callee port, sipp places the call to it. The trailing space keeps the address
        ' apart from the -sf option that follows.
        Dim remote As String = If(callee > 0, "127.0.0.1:" & callee & " ", "")
        ' sipp's screen goes to /dev/null: a reader that falls behind would stall sipp on a full pipe.
        Dim errors As String = Path.Combine(Path.GetTempPath(), "sipp-" & port & ".err")
        ' Deleting the file first keeps an earlier run's errors out of the failure message.
        File.Delete(errors)
        ' sh's exec replaces the shell with sipp, so the Peer's process is sipp itself and Kill on
        ' dispose reaches it. With -m 1, sipp runs one call and then exits, and WaitForUdp returns
        ' the Peer once sipp has bound its port.
        Dim peer As Peer = New Peer("/bin/sh", String.Format("-c ""exec /usr/bin/sipp {0}-sf {1} -i 127.0.0.1 -p {2} -m 1 -s screener -nostdin -timeout 30s -trace_err -error_file {3} > /dev/null""",
                                                            remote, scenarioFile, port, errors)).WaitForUdp(port)
        ' sipp takes a moment after binding before it reads; a message sent sooner is answered late
        ' and its retransmission then arrives after the scenario ended.
        Thread.Sleep(1000)
        ' The Peer is returned still running. Callers read ExitCode to learn whether the scenario
        ' finished.
        Return peer
    End Function

    ''' <summary>What sipp logged as errors, for a failed assertion.</summary>
    Function SippErrors(ByVal peer As Peer) As String
        ' All sipp-*.err files in the temp folder are concatenated, not only this peer's.
        Return String.Concat(Directory.GetFiles(Path.GetTempPath(), "sipp-*.err").Select(Function(f) File.ReadAllText(f)))
    End Function
End Module

Public Class OutgoingTests
    Public Sub New()
        EnsureLog()
    End Sub

    <Fact>
    Public Sub OptionsAreAnswered()
        ' Each test pairs a sipp port with the client port one above it, unique across tests, so
        ' parallel classes do not collide.
        Using peer As Peer = Sipp("options.xml", 16001)
            Dim client As New SIPClient(16002)
            ' Options returns the final status code, which is OK once sipp answers.
            Assert.Equal(SIPResponse.ResponseStatusCodes.OK, client.Options(Account(16002, 16001)))
            client.Close()
            ' ExitCode waits up to 30 seconds. Zero means sipp completed its scenario, and
            ' otherwise its error files become the message.
            Assert.True(peer.ExitCode() = 0, SippErrors(peer))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterAnswersTheDigestChallenge()
        Using peer As Peer = Sipp("register.xml", 16011)
            Dim client As New SIPClient(16012)
            ' Register returns OK only after the credentials in the account have answered sipp's
            ' challenge.
            Assert.Equal(SIPResponse.ResponseStatusCodes.OK, client.Register(Account(16012, 16011), 60))
            client.Close()
            Assert.True(peer.ExitCode() = 0, SippErrors(peer))
        End Using
    End Sub

    <Fact>
    Public Sub CallsThePeerHoldsRefersSendsDtmfAndHangsUp()
        Using peer As Peer = Sipp("call_to_peer.xml", 16021)
            Dim client As New SIPClient(16022)
            Dim auth As SIPAuthenticationDetails = Account(16022, 16021)
            Dim established As New ManualResetEvent(False)
            ' The SessionEstablished handler is attached inside SessionCreated, so it is in place
            ' before the dialog can be established and the event cannot be missed.
            AddHandler client.SessionCreated, Sub(s, e) AddHandler e.Session.SessionEstablished, Sub(s2, e2) established.Set()
            Try
                ' Invite returns the session, and establishment is then awaited through the event.
                Dim session As SIPSession = client.Invite(auth, "peer@127.0.0.1:16021", "application/sdp", Offer, "", 1, "")
                Await(established, "SessionEstablished")
                Assert.Equal(SIPSession.requestDirection.sent, session.Direction)
                Assert.Equal(SIPDialog.DialogState.established, session.Dialogs(0).State)
                ' The remote SDP is sipp's answer, which puts its audio on port 6000.
                Assert.Contains("m=audio 6000", session.RemoteSDPBody)

                ' Replacing rtpmap with a=sendonly in a re-INVITE puts the peer on hold. The test
                ' expects a 200 answer.
                Dim hold As SIPResponse = client.ReInvite(auth, session, "application/sdp", Offer.Replace("a=rtpmap:8 PCMA/8000", "a=sendonly"))
                Assert.Equal(200, hold.StatusCode)
                ' REFER, INFO and BYE each return True when the peer confirms them, sent in the
                ' order the scenario expects.
                Assert.True(client.Refer(auth, session, "<sip:newsdesk@127.0.0.1>"), "REFER")
                Assert.True(client.Info(auth, session, "5"), "INFO")
                Assert.True(client.Bye(auth, session), "BYE")
            Finally
                client.Close()
            End Try
            Assert.True(peer.ExitCode() = 0, SippErrors(peer))
        End Using
    End Sub

    <Fact>
    Public Sub CancelsACallThatRings()
        Using peer As Peer = Sipp("cancel.xml", 16031)
            Dim client As New SIPClient(16032)
            Dim auth As SIPAuthenticationDetails = Account(16032, 16031)
            Dim cancelled As New ManualResetEvent(False)
            Try
                Dim session As SIPSession = client.Invite(auth, "peer@127.0.0.1:16031", "application/sdp", Offer, "", 1, "")
                ' The handler can be attached after Invite returns, because the cancellation can
                ' only come after the CANCEL sent below.
                AddHandler session.SessionCancelled, Sub(s, e) cancelled.Set()
                ' The peer rings once the INVITE has gone out.
                For i As Integer = 1 To 100
                    ' SentTo is set once the INVITE has gone out. The loop polls up to 100 times
                    ' at 50 ms, about five seconds.
                    If session.OriginalInvite.SentTo IsNot Nothing Then Exit For
                    Thread.Sleep(50)
                Next
                ' The extra half second lets the peer's ringing response arrive, so CANCEL goes to
                ' a call that is already ringing.
                Thread.Sleep(500)
                Assert.True(client.Cancel(auth, session))
                Await(cancelled, "SessionCancelled")
            Finally
                client.Close()
            End Try
            Assert.True(peer.ExitCode() = 0, SippErrors(peer))
        End Using
    End Sub

    <Fact>
    Public Sub RetransmitsToASilentPeerAndTimesOut()
        ' A plain UDP socket holds the port but never answers, and keeps everything the client
        ' sends.
        Using silent As New Sockets.UdpClient(New IPEndPoint(IPAddress.Loopback, 16041))
            Dim client As New SIPClient(16042)
            Dim started As DateTime = Now
            ' With no answer, Options ends with RequestTimeout instead of blocking forever.
            Assert.Equal(SIPResponse.ResponseStatusCodes.RequestTimeout, client.Options(Account(16042, 16041)))
            client.Close()
            ' The transaction must have kept retransmitting for more than five seconds before
            ' giving up.
            Assert.True((Now - started).TotalSeconds > 5)

            ' The same request, sent again with growing pauses until the transaction gives up.
            Dim copies As New List(Of String)
            ' Available counts bytes still queued, so the loop drains every datagram the client
            ' sent.
            While silent.Available > 0
                Dim from As IPEndPoint = Nothing
                copies.Add(Text.Encoding.UTF8.GetString(silent.Receive(from)))
            End While
            ' Five copies means the original plus four retransmissions. Distinct leaving one value
            ' shows that all copies are identical.
            Assert.Equal(5, copies.Count)
            Assert.Single(copies.Distinct())
        End Using
    End Sub
End Class

Public Class IncomingTests
    Public Sub New()
        EnsureLog()
    End Sub

    <Fact>
    Public Sub TakesACallThatIsHeldSendsDtmfAndIsEndedByThePeer()
        ' The client is created before sipp starts, so its port is already bound when sipp places
        ' the call.
        Dim client As New SIPClient(16052)
        Dim auth As SIPAuthenticationDetails = Account(16052, 16051)
        Dim sessions As New BlockingCollection(Of SIPSession)
        Dim ended As New ManualResetEvent(False)
        Dim heldWith As String = Nothing
        ' The Offering handler accepts every incoming call.
        AddHandler client.Offering, Sub(s, e) e.Accept = OfferingEventArgs.AcceptType.AcceptCall
        ' The session's handlers are attached before it is queued for the test, so SessionEnded
        ' and the re-INVITE cannot arrive unhandled.
        AddHandler client.SessionCreated, Sub(s, e)
                                              AddHandler e.Session.SessionEnded, Sub(s2, e2) ended.Set()
                                              ' When the peer re-INVITEs with sendonly, the body
                                              ' is recorded and answered at once with a recvonly
                                              ' SDP.
                                              AddHandler e.Session.SessionReinvite, Sub(s3, e3)
                                                                                       heldWith = e3.Request.Body
                                                                                       e3.Accept = OfferingEventArgs.AcceptType.now
                                                                                       e3.AcceptBody = Offer.Replace("a=rtpmap:8 PCMA/8000", "a=recvonly")
                                                                                   End Sub
                                              sessions.Add(e.Session)
                                          End Sub
        Try
            ' sipp on 16051 calls the client on 16052. The client stays open outside this Using
            ' block and is closed in Finally.
            Using peer As Peer = Sipp("call_from_peer.xml", 16051, 16052)
                Dim session As SIPSession = Nothing
                ' The test waits up to ten seconds for the incoming session.
                Assert.True(sessions.TryTake(session, 10000))
                Assert.Equal(SIPSession.requestDirection.received, session.Direction)
                ' The display name is compared in lower case, so the case of the name in the
                ' scenario does not matter.
                Assert.Equal("caller", session.Dialogs(0).RemoteRecipient.DisplayName.ToLowerInvariant())
                ' The dialog is already established when Accept returns True.
                Assert.True(client.Accept(auth, session, "application/sdp", Offer))
                Assert.Equal(SIPDialog.DialogState.established, session.Dialogs(0).State)
                ' The peer holds the call, sends DTMF and hangs up, and SessionEnded marks the
                ' end.
                Await(ended, "SessionEnded")
                Assert.Contains("a=sendonly", heldWith)
                ' LocalSDPBody now holds the recvonly body given in the answer to the re-INVITE.
                Assert.Contains("a=recvonly", session.LocalSDPBody)
                Assert.True(peer.ExitCode() = 0, SippErrors(peer))
            End Using
        Finally
            client.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RefusesACallItTook()
        Dim client As New SIPClient(16062)
        Dim sessions As New BlockingCollection(Of SIPSession)
        AddHandler client.Offering, Sub(s, e) e.Accept = OfferingEventArgs.AcceptType.AcceptCall
        AddHandler client.SessionCreated, Sub(s, e) sessions.Add(e.Session)
        Try
            Using peer As Peer = Sipp("refuse.xml", 16061, 16062)
                Dim session As SIPSession = Nothing
                Assert.True(sessions.TryTake(session, 10000))
                ' Refuse must return True, and sipp's exit code shows it saw the refusal as the
                ' scenario expects.
                Assert.True(client.Refuse(Account(16062, 16061), session))
                Assert.True(peer.ExitCode() = 0, SippErrors(peer))
            End Using
        Finally
            client.Close()
        End Try
    End Sub
End Class

Public Class ParsingTests
    Public Sub New()
        ' The constructor registers the SIP URI parser, so Uri can parse the sip: URIs these tests
        ' build and read host and port from them.
        SIPStyleUriParser.RegisterSIPUriParser()
    End Sub

    <Fact>
    Public Sub ReadsARequestWithFoldedCompactAndListedHeaders()
        ' The request mixes a folded Subject line (its continuation starts with a tab), the
        ' compact "f" form of From, two Vias in one header, and a body longer than its
        ' Content-Length of 3.
        Dim text As String = "INVITE sip:screener@127.0.0.1:5062 SIP/2.0" & vbCrLf &
            "Via: SIP/2.0/UDP 127.0.0.2:5070;branch=z9hG4bKa1, SIP/2.0/UDP 127.0.0.3:5080;branch=z9hG4bKb2;received=127.0.0.9" & vbCrLf &
            "f: ""Caller"" <sip:caller@127.0.0.2>;tag=t1" & vbCrLf &
            "To: <sip:screener@127.0.0.1>" & vbCrLf &
            "Subject: traffic" & vbCrLf & vbTab & "report" & vbCrLf &
            "Call-ID: c1" & vbCrLf & "CSeq: 7 INVITE" & vbCrLf &
            "Content-Type: application/sdp" & vbCrLf & "Content-Length: 3" & vbCrLf & vbCrLf & "v=0trailing"

        Dim request As SIPRequest = SIPRequest.GetRequest(text, New IPEndPoint(IPAddress.Loopback, 5070))

        ' An INVITE method yields the SIPInviteRequest subtype.
        Assert.IsType(Of SIPInviteRequest)(request)
        Assert.Equal("127.0.0.1", request.RequestUri.Host)
        Assert.Equal(5062, request.RequestUri.Port)
        ' The comma-separated Via header is split into two entries.
        Assert.Equal(2, request.Vias.Count)
        Assert.Equal("z9hG4bKa1", request.FirstVia.Branch)
        ' The received parameter is read from the second Via.
        Assert.Equal("127.0.0.9", CType(request.Vias(1), SIPViaHeader).Received)
        Assert.Equal("Caller", request.FromHeader.DisplayName)
        Assert.Equal("t1", request.FromHeader.Tag)
        ' A To header without a tag gives Nothing, not an empty string.
        Assert.Null(request.ToHeader.Tag)
        ' The folded lines are joined with one space, and the header lookup ignores the case of
        ' the name.
        Assert.Equal("traffic report", request.GetHeader("subject").Value)
        Assert.Equal(7, request.CSeqHeader.Sequence)
        Assert.Equal(SIPRequest.RequestMethod.Invite, request.CSeqHeader.Method)
        ' The body is cut to Content-Length: its 3 characters give "v=0", and "trailing" is
        ' dropped.
        Assert.Equal("v=0", request.Body)
    End Sub

    <Fact>
    Public Sub WritesResponsesWithCrLfLines()
        ' Nothing is passed as the source end point, because this request is only parsed and
        ' answered here.
        Dim request As SIPRequest = SIPRequest.GetRequest("BYE sip:a@127.0.0.1 SIP/2.0" & vbCrLf & "Via: SIP/2.0/UDP 127.0.0.2;branch=z9hG4bKx" & vbCrLf &
            "From: <sip:b@127.0.0.2>;tag=f" & vbCrLf & "To: <sip:a@127.0.0.1>;tag=t" & vbCrLf & "Call-ID: c" & vbCrLf & "CSeq: 2 BYE" & vbCrLf & vbCrLf, Nothing)
        Dim text As String = New SIPResponse(request, SIPResponse.ResponseStatusCodes.CallTransactionDoesNotExist, "new").GetMessage()

        ' The reason phrase is built from the status code's name with spaces between the words.
        Assert.StartsWith("SIP/2.0 481 Call Transaction Does Not Exist" & vbCrLf, text)
        ' The To header, with its tag, is copied into the response unchanged.
        Assert.Contains("To: <sip:a@127.0.0.1>;tag=t" & vbCrLf, text)
        ' Once all CRLF pairs are removed, no bare LF may remain, so every line ends with CRLF.
        Assert.DoesNotContain(vbLf, text.Replace(vbCrLf, ""))
        Dim response As New SIPResponse(text, New IPEndPoint(IPAddress.Loopback, 5060))
        Assert.Equal(481, response.StatusCode)
        ' 481 is a final response, not a provisional one.
        Assert.False(response.Provisional)
        Assert.Equal(SIPRequest.RequestMethod.Bye, response.CSeqHeader.Method)
    End Sub

    <Fact>
    Public Sub AStrictRouterBecomesTheRequestUri()
        ' The first route has no lr parameter, so it is a strict router. The second route is a
        ' loose router.
        Dim routes As New List(Of SIPHeader) From {New SIPRouteHeader("Route", "<sip:proxy1@127.0.0.5>"), New SIPRouteHeader("Route", "<sip:proxy2@127.0.0.6;lr>")}
        Dim target As New Uri("sip:peer@127.0.0.7")

        Dim headers As List(Of SIPHeader) = SIPInDialogRequest.GetRouteHeaders(routes, target)

        ' The strict router is dropped from the list and the target is added as the last Route.
        ' For example, [strict, loose] with target T gives [loose, T].
        Assert.Equal(New String() {"<sip:proxy2@127.0.0.6;lr>", "<sip:peer@127.0.0.7>"}, headers.Select(Function(h) h.Value))
        ' The first remaining header is the loose router.
        Assert.True(CType(headers(0), SIPRouteHeader).IsLooseRouter)
    End Sub
End Class
