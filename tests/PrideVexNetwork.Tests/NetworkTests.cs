using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Web.Http;
using PrideVex.Network;
using Xunit;
using static PrideVexNetwork.Tests.TestLog;

namespace PrideVexNetwork.Tests
{
    public class TcpLinkTests
    {
        public TcpLinkTests() => EnsureLog();

        private static TcpClient Accept(TcpListener listener, Func<object> connect, out object connected)
        {
            var accepted = listener.AcceptTcpClientAsync();
            connected = connect();
            return accepted.Result;
        }

        private static string Take(BlockingCollection<byte> bytes, int count)
        {
            var text = new StringBuilder();
            for (int i = 0; i < count; i++)
            {
                Assert.True(bytes.TryTake(out byte b, 5000), "byte " + i + " after '" + text + "'");
                text.Append((char)b);
            }
            return text.ToString();
        }

        [Fact]
        public void SimpleClientCarriesBytesBothWaysAndReportsTheDisconnect()
        {
            var listener = new TcpListener(IPAddress.Loopback, 18001);
            listener.Start();
            try
            {
                var server = new BinaryClientSimple(Accept(listener, () => new BinaryClientSimple(IPAddress.Loopback, 18001, false, 500), out object c));
                var client = (BinaryClientSimple)c;
                var toServer = new BlockingCollection<byte>();
                var toClient = new BlockingCollection<byte>();
                var gone = new ManualResetEvent(false);
                server.Data += (sender, data) => toServer.Add(data[0]);
                client.Data += (sender, data) => toClient.Add(data[0]);
                client.Disconnected += () => gone.Set();
                server.StartListening();
                client.StartListening();

                client.SendData("on air");
                server.SendData(Encoding.ASCII.GetBytes("held"));
                Assert.Equal("on air", Take(toServer, 6));
                Assert.Equal("held", Take(toClient, 4));
                Assert.True(client.IsConnected());

                server.Close();
                Await(gone, "Disconnected");
            }
            finally
            {
                listener.Stop();
            }
        }

        [Fact]
        public void FramedClientDeliversWholeMessages()
        {
            var listener = new TcpListener(IPAddress.Loopback, 18002);
            listener.Start();
            try
            {
                var server = new BinaryClient(Accept(listener, () => new BinaryClient(IPAddress.Loopback, 18002, false, 8192), out object c), false, 8192);
                var client = (BinaryClient)c;
                var messages = new BlockingCollection<string>();
                server.Data += (sender, data) => messages.Add(Encoding.UTF8.GetString(data));
                server.StartListening(false);

                client.SendData("line 1 on hold");
                client.SendData("line 2 dropped");
                // A frame that arrives in two pieces is still one message.
                client.SendDataRaw(new byte[] { 0, 0, 0, 5, (byte)'c', (byte)'h' });
                client.SendDataRaw(Encoding.ASCII.GetBytes("at!"));

                Assert.True(messages.TryTake(out string first, 5000));
                Assert.True(messages.TryTake(out string second, 5000));
                Assert.True(messages.TryTake(out string third, 5000));
                Assert.Equal(new[] { "line 1 on hold", "line 2 dropped", "chat!" }, new[] { first, second, third });
                client.Close();
                server.Close();
            }
            finally
            {
                listener.Stop();
            }
        }

        [Fact]
        public void ServerAndEventClientExchangePackets()
        {
            using (var server = new TcpServer(18003, "test"))
            {
                TcpClientBB serverSide = null;
                var accepted = new ManualResetEvent(false);
                server.ClientConnected += (s, e) =>
                {
                    serverSide = new TcpClientBB(e.Client, true);
                    serverSide.DataReceived += (s2, d) => serverSide.SendPacket(Enumerable.Reverse(d.Data).ToArray());
                    accepted.Set();
                };
                using (var client = new TcpClientBB(new IPEndPoint(IPAddress.Loopback, 18003), "studio"))
                {
                    var received = new BlockingCollection<byte[]>();
                    var sent = new BlockingCollection<object>();
                    var gone = new ManualResetEvent(false);
                    client.DataReceived += (s, e) => received.Add(e.Data);
                    client.DataSent += (s, e) => sent.Add(e.State);
                    client.Disconnected += (s, e) => gone.Set();
                    Await(accepted, "ClientConnected");

                    client.SendPacketAsync(new byte[] { 1, 2, 3 }, "packet");
                    Assert.True(sent.TryTake(out object state, 5000));
                    Assert.Equal("packet", state);
                    Assert.True(received.TryTake(out byte[] reply, 5000));
                    Assert.Equal(new byte[] { 3, 2, 1 }, reply);

                    serverSide.Close();
                    Await(gone, "Disconnected");
                }
            }
        }

        [Fact]
        public void UdpClientSendsAndReceivesDatagrams()
        {
            using (var receiver = new UdpClientBB(18004))
            using (var sender = new UdpClientBB(0))
            {
                var received = new BlockingCollection<byte[]>();
                var sent = new BlockingCollection<object>();
                receiver.DataReceived += (s, e) => received.Add(e.Data);
                sender.DataSent += (s, e) => sent.Add(e.State);

                sender.SendPacketAsync(new byte[] { 7, 8 }, new IPEndPoint(IPAddress.Loopback, 18004), "datagram");
                Assert.True(sent.TryTake(out object state, 5000));
                Assert.Equal("datagram", state);
                Assert.True(received.TryTake(out byte[] data, 5000));
                Assert.Equal(new byte[] { 7, 8 }, data);
                Assert.Equal(18004, receiver.LocalEndPoint.Port);
            }
        }
    }

    public class TelnetClientTests
    {
        public TelnetClientTests() => EnsureLog();

        [Fact]
        public void LogsInAndGetsTheReplyToEachCommand()
        {
            string login = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "login.sh");
            Run("/bin/chmod", "+x " + login);
            using (var server = new Peer("/usr/bin/socat", $"TCP-LISTEN:12333,bind=127.0.0.1,reuseaddr,fork EXEC:\"/usr/sbin/telnetd -h -E {login}\",nofork"))
            {
                server.WaitForTcp(12333);
                using (var telnet = new TelnetClient("127.0.0.1", 12333))
                {
                    Assert.True(telnet.IsConnected);
                    telnet.Login("studio", "on-air", 5000);

                    Assert.StartsWith("VOIP packet size is 160 bytes", telnet.SendGetResponse("echo VOIP packet size is $((80*2)) bytes"));
                    string[] lines = telnet.SendGetResponse("printf 'SRC one\\nSRC two\\n'").Split(new[] { Environment.NewLine }, StringSplitOptions.None);
                    Assert.Equal(new[] { "SRC one", "SRC two" }, lines.Select(l => l.Trim()));
                }
            }
        }

        [Fact]
        public void ReportsNoConnectionAndAMissingPrompt()
        {
            Assert.False(new TelnetClient("127.0.0.1", 12334).IsConnected);

            var silent = new TcpListener(IPAddress.Loopback, 12335);
            silent.Start();
            try
            {
                using (var telnet = new TelnetClient("127.0.0.1", 12335))
                {
                    Assert.Throws<TimeoutException>(() => telnet.Login("user", "", 500));
                }
            }
            finally
            {
                silent.Stop();
            }
        }
    }

    public class NicTests
    {
        public NicTests() => EnsureLog();

        [Fact]
        public void FindsAddressesOfHostsAndOfThisMachine()
        {
            Assert.Equal(IPAddress.Loopback, Nic.GetIp4("localhost"));
            Assert.Equal(IPAddress.Parse("127.0.0.2"), Nic.GetIpAddress("127.0.0.2"));

            var adapters = Nic.GetAvailableNetworkAdapters();
            Assert.DoesNotContain(IPAddress.Loopback, adapters.Values);
            Assert.Contains(Nic.LookupLocalIp4(), adapters.Values);
        }
    }

    public class FileTransferTests
    {
        public FileTransferTests() => EnsureLog();

        [Fact]
        public void FtpUploadsListsDownloadsAndDeletes()
        {
            string served = NewFolder();
            string local = Path.Combine(NewFolder(), "running-order.txt");
            File.WriteAllText(local, "news at ten");
            using (var server = new Peer("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p 12131 -d {served} -u screener -P on-air -w"))
            {
                server.WaitForTcp(12131);
                Assert.StartsWith("226", new FtpClient("ftp://screener:on-air@127.0.0.1:12131/running-order.txt").UploadFile(local));

                var ftp = new FtpClient("ftp://screener:on-air@127.0.0.1:12131", true);
                Assert.Equal(new[] { "running-order.txt" }, ftp.GetDirectoryContents());
                Assert.Equal("news at ten", ftp.DownloadTextFile("running-order.txt"));
                Assert.Equal("news at ten", Encoding.ASCII.GetString(ftp.DownloadBinaryFile("running-order.txt")));
                Assert.StartsWith("250", ftp.DeleteFile("running-order.txt"));
                Assert.Empty(Directory.GetFiles(served));
            }
        }

        [Fact]
        public void SftpUploadsListsDownloadsAndDeletes()
        {
            // The account is made by .ci/run (see the README).
            string folder = NewFolder();
            string hostKey = Path.Combine(folder, "host_key");
            Run("/usr/bin/ssh-keygen", $"-q -t ed25519 -N \"\" -f {hostKey}");
            string config = Path.Combine(folder, "sshd_config");
            File.WriteAllText(config, $"ListenAddress 127.0.0.1\nPort 22\nHostKey {hostKey}\nPidFile {folder}/sshd.pid\n" +
                                      "UsePAM no\nPasswordAuthentication yes\nSubsystem sftp internal-sftp\n");
            Directory.CreateDirectory("/run/sshd");
            string local = Path.Combine(NewFolder(), "running-order.txt");
            File.WriteAllText(local, "news at ten");

            using (var server = new Peer("/usr/sbin/sshd", $"-D -e -f {config}"))
            {
                server.WaitForTcp(22);
                var sftp = new SFtpClient("sftp://sftp-screener:on-air@127.0.0.1");
                sftp.UploadFile(local);
                Assert.Contains("running-order.txt", sftp.GetDirectoryContents());
                Assert.Equal("news at ten", sftp.DownloadTextFile("running-order.txt"));
                sftp.DeleteFile("running-order.txt");
                Assert.DoesNotContain("running-order.txt", sftp.GetDirectoryContents());
            }
        }

    }

    /// <summary>A controller for the REST test; Web API finds it in the loaded assemblies.</summary>
    public class StudioController : ApiController
    {
        [HttpPost]
        public string Echo([FromBody] string text)
        {
            return text + " from " + RestApi.GetClientIp(Request);
        }
    }

    public class RestApiTests
    {
        public RestApiTests() => EnsureLog();

        [Fact]
        public void SelfHostAnswersRequests()
        {
            Assert.True(RestApi.Instance.Start("127.0.0.1", 18080));
            try
            {
                var request = new RestApiRequest("127.0.0.1", 18080)
                {
                    ApiMethod = "/api/studio/echo",
                    RequestHttpMethod = RestApiRequest.HttpMethod.Post,
                    RequestJson = "\"caller\""
                };
                Assert.Equal("OK", request.Invoke());
                Assert.StartsWith("\"caller from 127.0.0.1:", request.ResponseJson);

                Assert.Equal("NotFound", new RestApiRequest("127.0.0.1", 18080) { ApiMethod = "/api/nothing/here" }.Invoke());
            }
            finally
            {
                RestApi.Instance.Stop();
            }
        }
    }
}
