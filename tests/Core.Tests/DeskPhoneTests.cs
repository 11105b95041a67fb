using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using Core.Model;
using Xunit;

namespace Core.Tests
{
    /// <summary>
    /// The VSET desk phone: Core listens for it on 0.0.0.0:20518, the port the unit stand-ins of
    /// every test listen on at their own loopback addresses, and Linux lets a socket on 0.0.0.0
    /// and one on 127.0.0.x share no port. So Core's listener is opened in a network namespace
    /// the test makes (the test thread enters it with setns while Core opens the listener and the
    /// desk phone connects, then goes back); the unit and Core's connections to it stay outside.
    /// </summary>
    public class DeskPhoneTests : UnitFixture
    {
        private readonly string _namespace = "core-tests-vset-" + Process.GetCurrentProcess().Id;

        public DeskPhoneTests() : base("127.0.0.31")
        {
            Ip($"netns add {_namespace}");
            Ip($"-n {_namespace} link set lo up");
        }

        [Fact]
        public void DeskPhonePassesCommandsToTheUnitAndGetsItsEvents()
        {
            Settings.EnableUSBHeadset = false;
            using (var model = Connect())
            {
                model.RefreshLineStates();
                // A port that is taken at one update is tried again at the next.
                var taken = InNamespace(() => { var listener = new TcpListener(System.Net.IPAddress.Any, 20518); listener.Start(); return listener; });
                InNamespace(() => model.UpdateVoiceDevice(LicenseType.None));
                taken.Stop();
                InNamespace(() => model.UpdateVoiceDevice(LicenseType.None));
                using (var phone = InNamespace(() => new DeskPhone()))
                {
                    WaitFor(() => model.VSet != null, "desk phone accepted");
                    phone.Send("ping cc");
                    phone.Expect("pong cc");
                    phone.Send("login cc user=\"user\",password=\"\"");
                    phone.Expect("ack cc logged = TRUE");
                    Assert.True(model.VSet.IsAvailable);

                    FarEnd("ring studio.line#1 remote=\"5551234\"");
                    phone.Expect("event studio.line#1 state=RINGING_IN");
                    phone.Send("take studio.line#1 handset=TRUE");
                    phone.Expect("event studio.line#1 state=ON_HANDSET, raddr=\"127.0.0.31\"");
                    Assert.Equal("127.0.0.1", Unit.Studios[1].Lines[0].OwnerIp);
                    phone.Send("get studio line_list");
                    phone.Expect("indi studio line_list=[[ON_HANDSET");
                    phone.Send("drop studio.line#1");
                    phone.Expect("event studio.line#1 state=IDLE");

                    FarEnd("ring studio.line#2 remote=\"5550002\"");
                    WaitFor(() => model.Lines[1].State == LineModelState.RingingIn, "ringing line");
                    Assert.True(model.Lines[1].VsetAvailable());
                    model.Lines[1].VsetTakeLine();
                    phone.Expect("event studio.line#2 state=ON_HANDSET, raddr=\"127.0.0.31\"");
                    Assert.Equal("127.0.0.1", Unit.Studios[1].Lines[1].OwnerIp);
                }
                WaitFor(() => model.VSet == null, "desk phone released");
            }
        }

        [Fact]
        public void LicenceAboveLiteTakesTheHeadsetInsteadOfDeskPhones()
        {
            Settings.EnableUSBHeadset = true;
            using (var model = Connect())
            {
                InNamespace(() => model.UpdateVoiceDevice(LicenseType.Lite));
                Assert.Null(model.USBHeadset);
                using (InNamespace(() => new DeskPhone()))
                    WaitFor(() => model.VSet != null, "desk phone accepted");
                model.UpdateVoiceDevice(LicenseType.Full);
                Assert.NotNull(model.USBHeadset);
                Assert.Null(model.VSet);
                Assert.Throws<SocketException>(() => InNamespace(() => new DeskPhone()));
            }
        }

        /// <summary>A desk phone: the unit's protocol as lines over TCP to Core at 127.0.0.1:20518.</summary>
        private class DeskPhone : IDisposable
        {
            private readonly TcpClient _tcp = new TcpClient("127.0.0.1", 20518) { ReceiveTimeout = 10000 };
            private readonly StreamReader _reader;

            public DeskPhone() => _reader = new StreamReader(_tcp.GetStream());

            public void Send(string line)
            {
                byte[] data = System.Text.Encoding.ASCII.GetBytes(line + "\r\n");
                _tcp.GetStream().Write(data, 0, data.Length);
            }

            /// <summary>Reads lines until one starts with the text, answering Core's pings.</summary>
            public void Expect(string start)
            {
                string line;
                while (!(line = _reader.ReadLine() ?? throw new EndOfStreamException(start)).StartsWith(start))
                    if (line == "ping cc") Send("pong cc");
            }

            public void Dispose() => _tcp.Close();
        }

        [DllImport("libc", SetLastError = true)]
        private static extern int setns(IntPtr fd, int type);

        /// <summary>Runs the action on this thread inside the test's network namespace.</summary>
        private T InNamespace<T>(Func<T> action)
        {
            using (var home = File.OpenRead("/proc/thread-self/ns/net"))
            using (var ns = File.OpenRead("/var/run/netns/" + _namespace))
            {
                Assert.Equal(0, setns(ns.SafeFileHandle.DangerousGetHandle(), 0x40000000));
                try { return action(); }
                finally { Assert.Equal(0, setns(home.SafeFileHandle.DangerousGetHandle(), 0x40000000)); }
            }
        }

        private void InNamespace(Action action) => InNamespace(() => { action(); return 0; });

        private static void Ip(string arguments)
        {
            using (var ip = Process.Start(new ProcessStartInfo("ip", arguments) { UseShellExecute = false, RedirectStandardError = true }))
            {
                string error = ip.StandardError.ReadToEnd();
                ip.WaitForExit();
                Assert.True(ip.ExitCode == 0, "ip " + arguments + ": " + error);
            }
        }

        public override void Dispose()
        {
            base.Dispose();
            Ip($"netns del {_namespace}");
        }
    }
}
