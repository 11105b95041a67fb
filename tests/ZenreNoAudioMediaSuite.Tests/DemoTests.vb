Imports System.Threading
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>Demo calls: the demo's SIP client (127.0.0.1:5062, its server 5061) plays demoAudio.dat into its calls.</summary>
Public Class DemoTests
    <Fact>
    Public Sub DemoAnswersACallerAndCallsOutWithItsSound()
        DemoFileBesideProgram()
        Using control As AudioControlMediaSuite = NewControl(32800), heard As New RtpSink(32700), called As New RtpSink(32702), demo As Demo = control.CreateDemo()
            ' A caller rings the demo, which answers after three seconds; the caller hangs up.
            Using caller As Peer = SippPeer("demo_caller.xml", 5061, 5062)
                WaitUntil(Function() heard.Packets.Count >= 25, "the demo's sound at the caller")
                Assert.InRange(Crossings(heard.Samples().Skip(800).Take(4000).ToArray(), 8000), 850, 910)
                Assert.Equal(0, caller.ExitCode())
            End Using
            Assert.True(heard.Quiet())

            ' The demo calls out; the peer answers, listens and hangs up.
            Using callee As Peer = SippPeer("demo_callee.xml", 5061)
                demo.MakeCall("5551234")
                WaitUntil(Function() called.Packets.Count >= 25, "the demo's sound at the called peer")
                Assert.Equal(0, callee.ExitCode())
            End Using
            Assert.True(called.Quiet())
        End Using
    End Sub
End Class
