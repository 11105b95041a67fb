using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Core.Model;
using StreamCoders.Wave;
using Xunit;

namespace Core.Tests
{
    /// <summary>
    /// The USB headset: a line taken on it sends Opus RTP from Core (port 40000) to the unit's
    /// handset port, the unit's audio comes back to the headset's speakers, and a drop stops both.
    /// </summary>
    public class HeadsetTests : UnitFixture
    {
        private const string Mic = "Line In (USB Audio CODEC)", Speakers = "Speakers (USB Audio CODEC)";

        public HeadsetTests() : base("127.0.0.32")
        {
            // This is the address the unit must report as the owner of a line taken on the
            // headset.
            Settings.MyIPAddress = IPAddress.Parse("127.0.0.33");
            Settings.EnableUSBHeadset = true;
            Settings.SoundCardIn = Mic;
            Settings.SoundCardOut = Speakers;
        }

        [Fact]
        public void TakesALineOnTheHeadsetWithAudioBothWaysAndDropsIt()
        {
            WaveInput.SetTone(Mic, 440, 0.5);
            using (var model = Connect())
            {
                model.RefreshLineStates();
                model.UpdateVoiceDevice(LicenseType.Trial);
                FarEnd("ring studio.line#1 remote=\"5551234\"");
                WaitFor(() => model.Lines[0].State == LineModelState.RingingIn, "ringing line");
                Assert.True(model.Lines[0].USBheadsetAvailable());
                // Empties the speakers' buffer so that only audio played after the take counts
                // toward the loudness check.
                WaveOutput.TakePlayed(Speakers);

                model.Lines[0].USBHHeadsetTakeLine();
                VxUnit.Line line = Unit.Studios[1].Lines[0];
                WaitFor(() => line.Audio != null && line.Audio.Received > 25, "Core's RTP at the unit");
                Assert.Equal("127.0.0.33", line.OwnerIp);
                WaitFor(() => model.Lines[0].State == LineModelState.Active, "line on the headset");
                WaitFor(() => Loudest(WaveOutput.TakePlayed(Speakers)) > 3000, "the unit's audio on the speakers");

                VxUnit.AudioLeg leg = line.Audio;
                model.Lines[0].Drop();
                WaitFor(() => leg.Closed && line.State == "IDLE", "line dropped");
                // Once the leg has closed, the test binds that port itself and waits until a 300
                // ms receive times out, showing that Core no longer sends there.
                using (var udp = new UdpClient(new IPEndPoint(Address, leg.Port)))
                {
                    udp.Client.ReceiveTimeout = 300;
                    var from = new IPEndPoint(IPAddress.Any, 0);
                    WaitFor(() =>
                    {
                        try { udp.Receive(ref from); return false; }
                        catch (SocketException) { return true; }
                    }, "Core to stop sending");
                }
            }
        }

        public override void Dispose()
        {
            base.Dispose();
            WaveInput.SetSource(Mic, null);
        }

        /// <summary>
        /// Returns the peak absolute value of the 16-bit samples, or 0 for an empty buffer; an odd
        /// trailing byte is ignored.
        /// </summary>
        private static int Loudest(byte[] pcm) =>
            Enumerable.Range(0, pcm.Length / 2).Select(i => Math.Abs((int)BitConverter.ToInt16(pcm, 2 * i))).DefaultIfEmpty().Max();
    }
}
