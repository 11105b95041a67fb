// Stand-in for a mail server, for the e-mail jobs of 006_VelroToCommon (Compression/GZip.vb,
// Zip.vb): it takes mail over SMTP on a local address and keeps the raw text of each message.
// It answers only the commands a mail client sends and delivers nothing.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SmtpPeer
{
    public class SmtpPeer : IDisposable
    {
        private readonly TcpListener listener;
        private readonly List<string> messages = new List<string>();

        public SmtpPeer(IPAddress address, int port)
        {
            listener = new TcpListener(address, port);
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        /// <summary>The raw text (headers and body) of each message received so far.</summary>
        public string[] Messages
        {
            get { lock (messages) return messages.ToArray(); }
        }

        private void Accept()
        {
            try
            {
                while (true)
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    {
                        Serve(client.GetStream());
                    }
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        private void Serve(Stream stream)
        {
            var reader = new StreamReader(stream, Encoding.ASCII);
            var writer = new StreamWriter(stream, Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true };
            writer.WriteLine("220 localhost SMTP");
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                switch (line.Split(' ')[0].ToUpperInvariant())
                {
                    case "EHLO":
                    case "HELO":
                        writer.WriteLine("250 localhost");
                        break;
                    case "DATA":
                        writer.WriteLine("354 End data with <CR><LF>.<CR><LF>");
                        var text = new StringBuilder();
                        while ((line = reader.ReadLine()) != null && line != ".")
                        {
                            // A leading dot of the text is doubled on the wire.
                            text.Append(line.StartsWith("..") ? line.Substring(1) : line).Append("\r\n");
                        }
                        lock (messages) messages.Add(text.ToString());
                        writer.WriteLine("250 OK");
                        break;
                    case "QUIT":
                        writer.WriteLine("221 Bye");
                        return;
                    default:
                        // MAIL FROM, RCPT TO, RSET, NOOP
                        writer.WriteLine("250 OK");
                        break;
                }
            }
        }

        public void Dispose()
        {
            listener.Stop();
        }
    }
}
