/*
 * Wraps one TcpClient, either an accepted one passed in or a new connection to an endpoint, and
 * keeps an asynchronous read outstanding for its whole life. Each completed read raises
 * DataReceived with a copy of exactly the bytes received and then posts the next read. A zero-byte
 * read or any read error raises Disconnected instead. Sends are either blocking or asynchronous,
 * and the asynchronous path raises DataSent with the caller's state object. Close releases the
 * stream and client and nulls them, which makes a read callback that completes later return at
 * once.
 */
using System;
using System.IO;
using System.Net;
using System.Diagnostics;
using System.Net.Sockets;
using System.Threading;

namespace PrideVex.Network
{
    /// <summary>
    /// This class implements the behavior currently used by the security switch on all
    /// of its TCP connections.
    /// </summary>
    public class TcpClientBB : IDisposable
    {
        private SwitchLog _log;
        private TcpClient _tcp;
        private NetworkStream _stream;
        private byte[] _receivedData;

        /// <summary>
        /// Public delegate fields rather than events, so assigning one replaces every handler
        /// already attached.
        /// </summary>
        public EventHandler Disconnected;
        /// <summary>
        /// Reading starts inside the constructor. A chunk that arrives before a handler is assigned
        /// is dropped, because the invoke is null-conditional.
        /// </summary>
        public EventHandler<DataReceivedEventArgs> DataReceived;
        public EventHandler<DataSentEventArgs> DataSent;

        public string Tag { get; }
        public Stream Stream => _stream;
        /// <summary>
        /// 40960 bytes. The initializer runs before any constructor body, so CommonInit can size
        /// the receive buffer from it.
        /// </summary>
        public int ReceiveBufferSize { get; } = 4096 * 10;
        public IPEndPoint RemoteEndPoint => _tcp?.Client?.RemoteEndPoint as IPEndPoint;

        public TcpClientBB(TcpClient tcp, string tag = "")
        {
            // Must run before BeginRead, because it creates the log and the receive buffer that
            // the read fills.
            CommonInit();
            _tcp = tcp;
            _stream = _tcp.GetStream();
            Tag = string.IsNullOrEmpty(tag) ? tcp.Client.RemoteEndPoint.ToString() : tag;
            _stream.BeginRead(_receivedData, 0, _receivedData.Length, DataReceivedAsync, null);
        }

        public TcpClientBB(TcpClient tcp, bool setNoDelay, string tag = "")
        {
            CommonInit();
            _tcp = tcp;
            _tcp.NoDelay = setNoDelay;
            _stream = _tcp.GetStream();
            Tag = string.IsNullOrEmpty(tag) ? tcp.Client.RemoteEndPoint.ToString() : tag;
            _stream.BeginRead(_receivedData, 0, _receivedData.Length, DataReceivedAsync, null);
        }

        public TcpClientBB(IPEndPoint remoteEp, string tag = "")
        {
            CommonInit();
            _receivedData = new byte[ReceiveBufferSize];

            // Establish the remote endpoint for the socket. 
            _tcp = new TcpClient();
            // Connects synchronously, so the constructor blocks until connected and throws if the
            // connection fails.
            _tcp.Connect(remoteEp);
            _stream = _tcp.GetStream();

            Tag = string.IsNullOrEmpty(tag) ? remoteEp.ToString() : tag;
            _stream.BeginRead(_receivedData, 0, _receivedData.Length, DataReceivedAsync, null);
        }

        public TcpClientBB(IPEndPoint remoteEp, bool setNoDelay, string tag = "")
        {
            CommonInit();
            _receivedData = new byte[ReceiveBufferSize];

            // Establish the remote endpoint for the socket. 
            _tcp = new TcpClient();
            _tcp.Connect(remoteEp);
            _stream = _tcp.GetStream();
            _tcp.NoDelay = setNoDelay;

            Tag = string.IsNullOrEmpty(tag) ? remoteEp.ToString() : tag;
            _stream.BeginRead(_receivedData, 0, _receivedData.Length, DataReceivedAsync, null);
        }

        private void CommonInit()
        {
            _log = new SwitchLog("TcpClient", "TcpClient", TraceLevel.Info, Log.Instance);
            _receivedData = new byte[ReceiveBufferSize];
        }

        /// <summary>
        /// Blocks until the whole array is written. Write errors propagate to the caller.
        /// </summary>
        public void SendPacket(byte[] dgram)
        {
            _stream.Write(dgram, 0, dgram.Length);
        }

        /// <summary>
        /// The state object is not used for the write itself. It is handed back unchanged in the
        /// DataSent event arguments.
        /// </summary>
        public void SendPacketAsync(byte[] dgram, object state)
        {
            _stream.BeginWrite(dgram, 0, dgram.Length, SendPacketComplete, state);
        }

        /// <summary>
        /// Write errors surface only in the log here. DataSent is not raised for a failed write,
        /// and the caller receives no error.
        /// </summary>
        private void SendPacketComplete(IAsyncResult ar)
        {
            try
            {
                _stream.EndWrite(ar);
                _log.WriteVerbose($"{ToString()} - SendPacketComplete");
                // inform the owner
                DataSent?.Invoke(this, new DataSentEventArgs(ar.AsyncState));
            }
            catch (Exception e)
            {
                _log.WriteError(e.ToString());
            }
        }

        private void DataReceivedAsync(IAsyncResult ar)
        {
            // Close sets this to null, so a read that completes after closing ends without
            // touching the stream or raising any event.
            if (_tcp == null) return;

            try
            {
                int bytesRead = _stream.EndRead(ar);
                // The next read is posted only after the DataReceived handlers return, so handlers
                // for one connection run one at a time and a slow handler delays further reads.
                if (bytesRead > 0)
                {
                    // crop the received data
                    byte[] croppedData = new byte[bytesRead];
                    // Only the first bytesRead bytes belong to this read. For example, a 120-byte
                    // read yields a 120-byte array, not the full 40960-byte buffer.
                    Array.Copy(_receivedData, 0, croppedData, 0, bytesRead);

                    // callback
                    DataReceived?.Invoke(this, new DataReceivedEventArgs(croppedData));

                    // initiate a new read
                    _receivedData = new byte[ReceiveBufferSize];
                    _stream.BeginRead(_receivedData, 0, _receivedData.Length, DataReceivedAsync, null);
                }
                else
                {
                    // zero bytes received = end of stream.
                    Disconnected?.Invoke(this, EventArgs.Empty);
                }
            }
            catch (ThreadAbortException)
            {
                // if this thread is aborted, don't log it.
            }
            catch (Exception exception)
            {
                // Any read failure is treated as a disconnect: it is logged and Disconnected is
                // raised, and no new read is posted.
                _log?.WriteError($"{ToString()} - Disconnected due to exception '{exception.Message}'");

                Disconnected?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Nulling both fields stops the read callback from continuing. The null-conditional calls
        /// let Close run more than once without error.
        /// </summary>
        public void Close()
        {
            try
            {
                _stream?.Close();
                _tcp?.Close();
                _tcp = null;
                _stream = null;
            }
            catch (Exception exception)
            {
                _log?.WriteError(exception.ToString());
            }
        }

        public override string ToString()
        {
            // Prefixes the tag with the type's full name, and that combined text starts this
            // class's log lines.
            return $"{base.ToString()} - {Tag}";
        }

        public void Dispose()
        {
            Close();
        }
    }
}
