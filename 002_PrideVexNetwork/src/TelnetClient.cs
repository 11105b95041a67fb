using System;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace PrideVex.Network
{
    /// <summary>
    /// Command and response over telnet. It connects when created (IsConnected tells whether it
    /// did), answers the server's option negotiation (only Suppress Go Ahead is taken on), sends
    /// lines and returns the text that comes back. A reply ends when nothing more arrives for
    /// ReplyQuietMs.
    /// </summary>
    public class TelnetClient : IDisposable
    {
        public const int DefaultPort = 23;
        public const int ReplyQuietMs = 300;
        public const int ReplyTimeoutMs = 5000;

        private const byte SE = 240;
        private const byte SB = 250;
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        private readonly TcpClient _tcp = new TcpClient();
        private readonly NetworkStream _stream;
        // Where the reader is in the byte stream: text, after IAC, after a verb, in a
        // subnegotiation, after IAC in a subnegotiation.
        private enum ReadState { Text, Command, Option, Subnegotiation, SubnegotiationCommand }
        private ReadState _state;
        private Verbs _verb;

        public TelnetClient(string host) : this(host, DefaultPort)
        {
        }

        public TelnetClient(string host, int port)
        {
            try
            {
                _tcp.Connect(host, port);
                _stream = _tcp.GetStream();
            }
            catch (SocketException ex)
            {
                Log.General?.WriteWarning("Telnet {0}:{1} - connect failed - {2}", host, port, ex.Message);
            }
        }

        public bool IsConnected => _stream != null && _tcp.Connected;

        /// <summary>
        /// Answers the user name prompt and the password prompt (text ending in ':'), then reads
        /// what follows. A prompt missing for timeoutMs throws TimeoutException.
        /// </summary>
        public void Login(string user, string password, int timeoutMs)
        {
            WaitForPrompt(timeoutMs);
            WriteLine(user);
            WaitForPrompt(timeoutMs);
            WriteLine(password);
            Read(timeoutMs);
        }

        public void WriteLine(string line)
        {
            byte[] data = Latin1.GetBytes(line + "\r\n");
            _stream.Write(data, 0, data.Length);
        }

        /// <summary>Sends the command and returns the reply, trimmed.</summary>
        public string SendGetResponse(string cmd)
        {
            Read(ReplyQuietMs); // drops what came before the command
            WriteLine(cmd);
            return Read(ReplyTimeoutMs).Trim();
        }

        private void WaitForPrompt(int timeoutMs)
        {
            var text = new StringBuilder();
            DateTime deadline = DateTime.Now.AddMilliseconds(timeoutMs);
            while (!text.ToString().TrimEnd().EndsWith(":"))
            {
                if (DateTime.Now > deadline)
                    throw new TimeoutException("No prompt from the telnet server - received '" + text + "'");
                text.Append(Read(deadline.Subtract(DateTime.Now).TotalMilliseconds));
            }
        }

        /// <summary>
        /// Waits up to timeoutMs for data, then reads until the line has been quiet for
        /// ReplyQuietMs.
        /// </summary>
        private string Read(double timeoutMs)
        {
            var text = new StringBuilder();
            var buffer = new byte[4096];
            DateTime deadline = DateTime.Now.AddMilliseconds(timeoutMs);
            while (DateTime.Now < deadline || _stream.DataAvailable)
            {
                if (_stream.DataAvailable)
                {
                    int count = _stream.Read(buffer, 0, buffer.Length);
                    if (count == 0)
                        break;
                    text.Append(Negotiate(buffer, count));
                    deadline = DateTime.Now.AddMilliseconds(ReplyQuietMs);
                }
                else
                {
                    Thread.Sleep(10);
                }
            }
            return text.ToString();
        }

        /// <summary>Takes the telnet commands out of the received bytes and answers options.</summary>
        private string Negotiate(byte[] buffer, int count)
        {
            var text = new StringBuilder();
            for (int i = 0; i < count; i++)
            {
                byte b = buffer[i];
                switch (_state)
                {
                    case ReadState.Text:
                        if (b == (byte)Verbs.IAC)
                            _state = ReadState.Command;
                        else
                            text.Append((char)b);
                        break;
                    case ReadState.Command:
                        _state = ReadState.Text;
                        if (b == (byte)Verbs.IAC)
                            text.Append((char)b);
                        else if (b >= (byte)Verbs.WILL)
                        {
                            _verb = (Verbs)b;
                            _state = ReadState.Option;
                        }
                        else if (b == SB)
                            _state = ReadState.Subnegotiation;
                        break;
                    case ReadState.Option:
                        Answer(_verb, b);
                        _state = ReadState.Text;
                        break;
                    case ReadState.Subnegotiation:
                        if (b == (byte)Verbs.IAC)
                            _state = ReadState.SubnegotiationCommand;
                        break;
                    case ReadState.SubnegotiationCommand:
                        _state = b == SE ? ReadState.Text : ReadState.Subnegotiation;
                        break;
                }
            }
            return text.ToString();
        }

        private void Answer(Verbs verb, byte option)
        {
            bool accept = option == (byte)Options.SGA;
            Verbs reply;
            if (verb == Verbs.DO)
                reply = accept ? Verbs.WILL : Verbs.WONT;
            else if (verb == Verbs.WILL)
                reply = accept ? Verbs.DO : Verbs.DONT;
            else
                return; // WONT and DONT need no answer
            _stream.Write(new[] { (byte)Verbs.IAC, (byte)reply, option }, 0, 3);
        }

        public void Dispose()
        {
            _stream?.Dispose();
            _tcp.Close();
        }
    }
}
