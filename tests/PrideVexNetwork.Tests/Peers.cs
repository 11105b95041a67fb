/*
 * Helpers for tests that run external programs and the application log. Peer starts a program with
 * both output streams redirected and gathers their lines into one buffer under a lock, so Output
 * can be read while lines still arrive. WaitForTcp polls a loopback port until a connection
 * succeeds, and Dispose ends the program. TestLog starts the shared log at most once, makes a
 * fresh temp folder per call, runs a command to completion and turns a missed wait on a handle
 * into a TimeoutException.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace PrideVexNetwork.Tests
{
    /// <summary>A server program from Debian's packages, run on loopback for one test.</summary>
    public sealed class Peer : IDisposable
    {
        private readonly Process _process;
        private readonly StringBuilder _output = new StringBuilder();

        public Peer(string file, string arguments)
        {
            _process = Process.Start(new ProcessStartInfo(file, arguments)
            {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true
            });
            // Both streams append to the same builder from the process's reader callbacks, which
            // may run on different threads, so each append takes the builder's lock; the
            // end-of-stream callback carries null Data and adds only a line break.
            _process.OutputDataReceived += (s, e) => { lock (_output) _output.AppendLine(e.Data); };
            _process.ErrorDataReceived += (s, e) => { lock (_output) _output.AppendLine(e.Data); };
            // Reading starts only after both handlers are attached, so no early line is missed.
            _process.BeginOutputReadLine();
            _process.BeginErrorReadLine();
        }

        public string Output { get { lock (_output) return _output.ToString(); } }

        /// <summary>Waits until the program accepts TCP connections on the port.</summary>
        public Peer WaitForTcp(int port)
        {
            // Up to 100 attempts with 100 ms between failed ones gives about ten seconds plus
            // connect time; a refused connection throws SocketException and is retried.
            for (int i = 0; i < 100; i++)
            {
                try
                {
                    // The probe connection is closed at once; success shows only that the port
                    // accepts connections.
                    using (new TcpClient("127.0.0.1", port))
                        return this;
                }
                catch (SocketException)
                {
                    Thread.Sleep(100);
                }
            }
            // The message carries everything the program printed so far.
            throw new TimeoutException(Output);
        }

        public void Dispose()
        {
            // Kill is skipped once the program has exited; the wait that follows is bounded to
            // five seconds and its result is not checked.
            if (!_process.HasExited)
                _process.Kill();
            _process.WaitForExit(5000);
        }
    }

    public static class TestLog
    {
        private static readonly object Sync = new object();

        /// <summary>Starts the application log once, as the program does before anything else.</summary>
        public static void EnsureLog()
        {
            // The lock makes the null check and the creation one step, so parallel test classes
            // start the log at most once.
            lock (Sync)
            {
                if (VelroTo.Common.Log.General != null)
                    return;
                string folder = Path.Combine(Path.GetTempPath(), "PrideVexNetworkTests");
                Directory.CreateDirectory(folder);
                VelroTo.Common.Log.CreateInstance(folder, "Tests ", 1);
            }
        }

        public static string NewFolder()
        {
            // The GUID's 32-digit form without hyphens names each folder, so no two calls share
            // one.
            string folder = Path.Combine(Path.GetTempPath(), "PrideVexNetworkTests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        public static void Run(string file, string arguments)
        {
            // Waits with no time limit, and the exit code is not checked.
            using (var process = Process.Start(file, arguments))
                process.WaitForExit();
        }

        public static void Await(WaitHandle signal, string what)
        {
            if (!signal.WaitOne(5000))
                throw new TimeoutException(what);
        }
    }
}
