using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Core.Brabevex.Recording;
using Core.Model;
using Xunit;

namespace Core.Tests
{
    /// <summary>
    /// Records an on-air call: the test plays the hybrid's two Livewire streams (RTP, 24-bit
    /// stereo, big-endian) to their multicast groups on loopback and reads the WAV Core writes.
    /// </summary>
    public class RecordingTests : UnitFixture
    {
        // Livewire channels of the unit's first hybrid: it sends the caller, it receives the studio.
        private const int CallerChannel = 200 * 256 + 1, StudioChannel = 200 * 256 + 2;
        private const short StudioSample = 1000, CallerSample = -2000;
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "CoreTests", "rec-" + Guid.NewGuid().ToString("N"));

        public RecordingTests() : base("127.0.0.30")
        {
            Settings.MyIPAddress = Address;
            Settings.RecordingFolder = _folder;
            Unit.Studios[1].Hybrids[0][0] = CallerChannel.ToString();
            Unit.Studios[1].Hybrids[0][1] = StudioChannel.ToString();
        }

        [Fact]
        public void RecordsManuallyAndAttachesTheFileToTheCallLog()
        {
            using (var model = Connect())
            {
                HybridModel hybrid = OnAir(model, RecordingMode.Manual);
                Assert.False(hybrid.Recording);
                hybrid.StartRecording();
                Assert.True(hybrid.Recording);
                PlayLivewire();
                hybrid.StopRecording();
                RecordingModel recording = Assert.Single(hybrid.Recordings);
                CheckWave(recording.FileLocation);

                var saved = DropAndSave(model);
                Assert.Equal(recording.FileLocation, Assert.Single(saved.Recordings).FileLocation);
                Assert.Empty(hybrid.Recordings);
            }
        }

        [Fact]
        public void RecordsAutomaticallyWhileTheLineIsOnAir()
        {
            using (var model = Connect())
            {
                HybridModel hybrid = OnAir(model, RecordingMode.Automatic);
                WaitFor(() => hybrid.Recording, "automatic recording");
                LineModel line = hybrid.AssociatedLines.Single();
                PlayLivewire();

                var saved = DropAndSave(model);
                Assert.False(hybrid.Recording);
                RecordingModel recording = Assert.Single(line.CallLog.Recordings);
                Assert.Equal(recording.FileLocation, Assert.Single(saved.Recordings).FileLocation);
                Assert.Equal("5551234", saved.Number);
                int bytes = CheckWave(recording.FileLocation);
                Assert.Equal(bytes / 192000, recording.Length); // whole seconds of 48 kHz 16-bit stereo
                Assert.Equal(recording.Length, saved.Recordings[0].Length);
                Assert.InRange(saved.Recordings[0].StartTimeUTC, DateTime.UtcNow.AddSeconds(-30), DateTime.UtcNow);
            }
        }

        [Fact]
        public void MapsLivewireChannelsToMulticastGroups()
        {
            Assert.Equal(IPAddress.Parse("239.192.200.1"), VxHybridRecorder.ToLivewireAddress(CallerChannel));
            Assert.Equal(IPAddress.Parse("239.192.1.44"), VxHybridRecorder.ToLivewireAddress(300));
            Assert.Equal(IPAddress.Parse("239.193.0.5"), VxHybridRecorder.ToLivewireAddress(-5));
        }

        /// <summary>Rings line 1, takes it on air on the first hybrid and waits for the hybrid to hold it.</summary>
        private HybridModel OnAir(BrabevexModel model, RecordingMode mode)
        {
            model.RefreshLineStates();
            model.RefreshStudioHybrids(mode);
            HybridModel hybrid = model.Hybrids[0];
            FarEnd("ring studio.line#1 remote=\"5551234\"");
            WaitFor(() => model.Lines[0].State == LineModelState.RingingIn, "ringing line");
            model.Lines[0].TakeOnAir(hybrid.HybridPosition);
            WaitFor(() => hybrid.AssociatedLines.Count == 1, "line on the hybrid");
            return hybrid;
        }

        private XScreenCloud.DTO.PhoneCallRecordDTO DropAndSave(BrabevexModel model)
        {
            XScreenCloud.DTO.PhoneCallRecordDTO saved = null;
            model.CallLogPendingSave += (s, e) => saved = e.CallLogs.Single();
            model.DropLine(1);
            WaitFor(() => saved != null, "call log pending save");
            return saved;
        }

        /// <summary>Plays 1.2 s of both streams, 5 ms a packet, then waits for Core to write a second of them.</summary>
        private void PlayLivewire()
        {
            using (var udp = new UdpClient(new IPEndPoint(Address, 0)))
            {
                udp.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, Address.GetAddressBytes());
                for (int n = 0; n < 240; n++)
                {
                    udp.Send(Packet(n, CallerSample), 12 + 1440, new IPEndPoint(VxHybridRecorder.ToLivewireAddress(CallerChannel), 5004));
                    udp.Send(Packet(n, StudioSample), 12 + 1440, new IPEndPoint(VxHybridRecorder.ToLivewireAddress(StudioChannel), 5004));
                    System.Threading.Thread.Sleep(4);
                }
            }
            WaitFor(() => Directory.GetFiles(_folder, "*.pcm").Select(f => new FileInfo(f).Length).FirstOrDefault() >= 192000, "recorded audio");
        }

        /// <summary>An RTP packet of 240 stereo 24-bit frames, every left sample the given value.</summary>
        private static byte[] Packet(int n, short left)
        {
            var packet = new byte[12 + 1440];
            packet[0] = 0x80;
            packet[1] = 97;
            packet[2] = (byte)(n >> 8);
            packet[3] = (byte)n;
            for (int i = 12; i < packet.Length; i += 6)
            {
                packet[i] = (byte)(left >> 8);
                packet[i + 1] = (byte)left;
                packet[i + 3] = 0x55; // the right sample, which the recorder drops
            }
            return packet;
        }

        /// <summary>A 48 kHz 16-bit stereo WAV, left the studio's samples, right the caller's.</summary>
        private static int CheckWave(string path)
        {
            byte[] wav = File.ReadAllBytes(path);
            Assert.Equal("RIFF", System.Text.Encoding.ASCII.GetString(wav, 0, 4));
            Assert.Equal(2, BitConverter.ToInt16(wav, 22));
            Assert.Equal(48000, BitConverter.ToInt32(wav, 24));
            Assert.Equal(16, BitConverter.ToInt16(wav, 34));
            int length = BitConverter.ToInt32(wav, 40);
            Assert.Equal(wav.Length - 44, length);
            Assert.True(length >= 192000, "recorded bytes: " + length);
            for (int i = 44; i < wav.Length; i += 4)
            {
                Assert.Equal(StudioSample, BitConverter.ToInt16(wav, i));
                Assert.Equal(CallerSample, BitConverter.ToInt16(wav, i + 2));
            }
            return length;
        }

        public override void Dispose()
        {
            base.Dispose();
            if (Directory.Exists(_folder)) Directory.Delete(_folder, true);
        }
    }
}
