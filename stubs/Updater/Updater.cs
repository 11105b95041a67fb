// Stand-in for the local updater program, which cannot be had here; not the updater's code. It
// listens on 127.0.0.1:3050 as 005_Core's Tools/UpdaterComms.cs expects: the program connects, sends
// the version to install as UTF-8 text with no framing (002's BinaryClientSimple.SendData), and
// closes. Each version received is kept and printed; nothing is installed.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Updater
{
    public class Updater : IDisposable
    {
        public const int Port = 3050;
        private readonly TcpListener _listener;
        private readonly List<string> _versions = new List<string>();

        /// <summary>Raised with each version received.</summary>
        public event Action<string> UpdateRequested;

        public Updater()
        {
            _listener = new TcpListener(IPAddress.Loopback, Port);
            _listener.Start();
            new Thread(Accept) { IsBackground = true, Name = "Updater listener" }.Start();
        }

        /// <summary>The versions received so far, in order.</summary>
        public string[] Versions
        {
            get { lock (_versions) return _versions.ToArray(); }
        }

        private void Accept()
        {
            try
            {
                while (true)
                {
                    string version;
                    using (TcpClient client = _listener.AcceptTcpClient())
                    using (var reader = new StreamReader(client.GetStream(), Encoding.UTF8))
                        version = reader.ReadToEnd().Trim();
                    lock (_versions) _versions.Add(version);
                    Console.WriteLine("Update requested: {0}", version);
                    UpdateRequested?.Invoke(version);
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        public void Dispose()
        {
            _listener.Stop();
        }

        public static void Main(string[] args)
        {
            using (new Updater())
            {
                Console.WriteLine("Updater stand-in listening on 127.0.0.1:{0}; an empty line or end of input stops it", Port);
                while (!string.IsNullOrEmpty(Console.ReadLine()))
                {
                }
            }
        }
    }
}
