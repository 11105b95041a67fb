Imports System.Net
Imports System.Threading
Imports VelroTo.SIP
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>A SIP phone (sipp on 127.0.0.1:32990) as the studio's handset, through 003's SIP client on port 5060.</summary>
Public Class HandsetTests
    <Fact>
    Public Sub PhoneRegistersIsCalledDialsAndHangsUp()
        ' A fresh folder under the temp path for each run keeps this ini apart from every other
        ' run, since the handset writes to it during the test.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "HandsetTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim ini As String = Path.Combine(folder, "soloDevices.ini")
        ' The handset section starts with only a username; a successful registration adds the
        ' registered address and port, which the assertions after the first phone check.
        File.WriteAllLines(ini, {"[handset]", "username=handset"})
        Using control As AudioControlMediaSuite = NewControl(32900)
            Dim sip As New SIPClient(5060)
            Dim handset As New AudioDeviceHandset(sip, control, IPAddress.Loopback, ini, G711)
            ' The program hands the SIP client's events to the handset.
            AddHandler sip.RegisterRequest, Sub(s, e) handset.OnRegisterRequest(e)
            ' All three SIP events are wired before any sipp phone starts, so no register, invite
            ' or new session can arrive while unhandled.
            AddHandler sip.Offering, Sub(s, e) handset.OnOffering(e)
            AddHandler sip.SessionCreated, Sub(s, e) handset.OnSessionCreated(e)
            Dim hungUp As New List(Of Guid)
            Dim dialled As New List(Of String)
            ' These lists collect the handset's events as they are raised; the test reads them
            ' only through WaitUntil polling.
            AddHandler handset.HangUp, Sub(s, e) hungUp.Add(e.SessionGuid)
            AddHandler handset.Dial, Sub(s, e) dialled.Add(e.Number)
            Try
                ' The phone on 32990 registers with the SIP client on 5060, and an exit code of 0
                ' means every step of the scenario completed.
                Using phone As Peer = SippPeer("phone_register.xml", 32990, 5060)
                    Assert.Equal(0, phone.ExitCode())
                End Using
                Assert.True(handset.Available)
                Dim saved As String = File.ReadAllText(ini)
                Assert.Contains("registeredAddress=127.0.0.1", saved)
                Assert.Contains("registeredPort=32990", saved)

                ' A call for the handset rings the phone, which picks up and later hangs up.
                Dim first As New JobCall(New IPEndPoint(IPAddress.Loopback, 32906), FarEndSdp(32902, 8))
                ' This scenario is given only the phone's port because the handset places this
                ' call itself, through StartAudio on the next line.
                Using phone As Peer = SippPeer("phone_rings.xml", 32990)
                    handset.StartAudio(first)
                    Assert.Equal(0, phone.ExitCode())
                End Using
                ' The phone ends the call itself, so the test waits for the HangUp event with this
                ' call's session guid before stopping its audio.
                WaitUntil(Function() hungUp.Contains(first.PhonecallSessionGuid), "hang-up from the phone")
                handset.StopAudio(first.PhonecallSessionGuid)

                ' The phone dials a number; the program puts the call through, then hangs up.
                Using phone As Peer = SippPeer("phone_dials.xml", 32990, 5060)
                    WaitUntil(Function() dialled.Count > 0, "the number dialled")
                    Assert.Equal("5551234", dialled(0))
                    Dim second As New JobCall(New IPEndPoint(IPAddress.Loopback, 32908), FarEndSdp(32904, 8))
                    handset.StartAudio(second)
                    ' After StartAudio answers the dialled call, the handset session's first
                    ' dialog must reach established before the test stops the audio.
                    WaitUntil(Function() handset.HandsetSession.Dialogs(0).State = SIPDialog.DialogState.established, "the phone's call put through")
                    handset.StopAudio(second.PhonecallSessionGuid)
                    Assert.Equal(0, phone.ExitCode())
                End Using
            Finally
                ' Disposing in Finally releases the handset even when an assertion fails, and does
                ' so before the control's Using block ends.
                handset.Dispose()
            End Try
        End Using
    End Sub
End Class
