/*
 * Wraps a connected TCP socket and turns its stream into events. A read loop starts as soon as a
 * connection exists. Each completed read raises DataReceived with its own copy of the bytes and
 * then starts the next read. The loop ends with Disconnected when the peer closes the link or a
 * read fails. A connection can be handed in from an already-connected socket, opened by a
 * constructor, or opened later through Connect after the tag-only constructor. Sends write to the
 * same NetworkStream, and Close nulls both fields, which the read callback checks.
 */
using System;
using System.Net;
using System.Net.Sockets;

namespace PrideVex.Network
{
    public class TcpClient : IDisposable
    {
        private bool _disposedValue;
        /// <summary>
        /// One log is shared by every instance, with a default level of Info.
        /// </summary>
        internal static SwitchLog TcpClientLog = new SwitchLog("TcpClient", "TcpClient", System.Diagnostics.TraceLevel.Info, Log.Instance);
        /// <summary>
        /// A single read delivers at most this many bytes, so a larger message from the peer
        /// arrives split over several DataReceived events.
        /// </summary>
        private static readonly int _ReceiveBufferSize = 40960;

        public event EventHandler Disconnected;
        public event EventHandler<DataReceivedEventArgs> DataReceived;
        public event EventHandler<DataSentEventArgs> DataSent;

        /// <summary>
        /// When no tag is given, this holds the remote endpoint's address:port text. It stays empty
        /// only for the tag-only constructor until Connect is called.
        /// </summary>
        public string Tag { get; private set; } = string.Empty;

        /// <summary>
        /// The buffer for the pending BeginRead. It is replaced by a fresh array after each
        /// non-empty read.
        /// </summary>
        private byte[] _ReceivedData = new byte[_ReceiveBufferSize];

        private System.Net.Sockets.TcpClient _tcp;
        private NetworkStream _stream;

        /// <summary>
        /// Reading starts before this constructor returns, so handlers attached afterwards are
        /// attached while a read is already pending.
        /// </summary>
        public TcpClient(System.Net.Sockets.TcpClient tcp, string tag = "")
        {
            _tcp = tcp;
            _stream = _tcp.GetStream();
            Tag = String.IsNullOrEmpty(tag) ? tcp.Client.RemoteEndPoint.ToString() : tag;
            _stream.BeginRead(_ReceivedData, 0, _ReceivedData.Length, DataReceivedAsync, null);
        }

        /// <summary>
        /// The connect is blocking and throws if it fails, before any read is started.
        /// </summary>
        public TcpClient(IPEndPoint remoteEp, string tag = "")
        {
            _tcp = new System.Net.Sockets.TcpClient();
            _tcp.Connect(remoteEp);
            _stream = _tcp.GetStream();
            Tag = String.IsNullOrEmpty(tag) ? remoteEp.ToString() : tag;
            _stream.BeginRead(_ReceivedData, 0, _ReceivedData.Length, DataReceivedAsync, null);
        }

        /// <summary>
        /// This leaves _tcp and _stream null, so Connect must run before any send or RemoteEndPoint
        /// call.
        /// </summary>
        public TcpClient(string tag = "")
        {
            if (!String.IsNullOrEmpty(tag))
                Tag = tag;
        }

        /// <summary>
        /// Unlike the constructors, this keeps a tag that is already set and fills Tag only when it
        /// is empty.
        /// </summary>
        public void Connect(IPEndPoint remoteEp)
        {
            _tcp = new System.Net.Sockets.TcpClient();
            _tcp.Connect(remoteEp);
            _stream = _tcp.GetStream();
            if (String.IsNullOrEmpty(Tag))
                Tag = remoteEp.ToString();
            _stream.BeginRead(_ReceivedData, 0, _ReceivedData.Length, DataReceivedAsync, null);
        }

        public TcpClient(IPEndPoint remoteEp, bool setNoDelay, string tag = "")
        {
            _tcp = new System.Net.Sockets.TcpClient();
            _tcp.Connect(remoteEp);
            // Setting true turns off Nagle batching, so small writes go out at once instead of
            // being coalesced.
            _tcp.NoDelay = setNoDelay;
            _stream = _tcp.GetStream();
            Tag = String.IsNullOrEmpty(tag) ? remoteEp.ToString() : tag;
            _stream.BeginRead(_ReceivedData, 0, _ReceivedData.Length, DataReceivedAsync, null);
        }

        public override string ToString()
        {
            return String.Format("{0} - {1}", base.ToString(), Tag);
        }

        /// <summary>
        /// Reports the fixed read size, not the socket's own buffer setting.
        /// </summary>
        public int ReceiveBufferSize {  get { return _ReceiveBufferSize; } }

        public void SendPacket(byte[] dgram)
        {
            // Blocks until the whole array has been written to the stream.
            _stream.Write(dgram, 0, dgram.Length);
        }

        public void SendPacketAsync(byte[] dgram, object state)
        {
            // Returns at once. The caller's state comes back in DataSentEventArgs when the write
            // completes.
            _stream.BeginWrite(dgram, 0, dgram.Length, SendPacketComplete, state);
        }
        /// <summary>
        /// Runs on an I/O thread. A failed EndWrite is logged only, and DataSent is not raised for
        /// it.
        /// </summary>
        private void SendPacketComplete(IAsyncResult ar)
        {
            try
            {
               _stream.EndWrite(ar);
               TcpClientLog.WriteVerbose(ToString() + " - SendPacketComplete");

                if (DataSent != null)
                    DataSent(this, new DataSentEventArgs(ar.AsyncState));
            }
            catch (Exception ex)
            {
                Log.General.WriteError("{0} - SendPacketComplete failed - {1}", ToString(), ex.Message);

            }
        }

        /// <summary>
        /// Completion callback of the read loop. Only the branch with data starts another read; a
        /// zero-length read, an exception, or a prior Close ends the loop.
        /// </summary>
        private void DataReceivedAsync(IAsyncResult ar)
        {
            try
            {
                // Close sets _tcp to null, so a read that completes after Close is dropped here
                // without EndRead. A read that failed on a dropped link goes on to EndRead.
                if (_tcp == null)
                {
                    TcpClientLog.WriteWarning(ToString() + " - not connected - aborting received data");
                    return;
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.ToString());
                return;
            }

            try
            {
                // Zero means the remote side closed the connection gracefully.
                int length = _stream.EndRead(ar);

                if (length > 0)
                {
                    // The handler gets an array sized to the data. For example, a 120-byte read
                    // yields a 120-element array rather than the 40960-byte buffer.
                    byte[] receivedData = new byte[length];
                    Array.Copy(_ReceivedData, 0, receivedData, 0, length);

                    if (DataReceived != null)
                        DataReceived(this, new DataReceivedEventArgs(receivedData));

                    _ReceivedData = new byte[_ReceiveBufferSize];

                    //wait for more traffic
                    _stream.BeginRead(_ReceivedData, 0, _ReceivedData.Length, DataReceivedAsync, null);
                }
                else
                {
                    // No new read is issued here, so the loop stops after Disconnected.
                    if (Disconnected != null)
                        Disconnected(this, EventArgs.Empty);
                }
            }
            catch (System.Threading.ThreadAbortException)
            {
                //ignore
            }
            catch (System.IO.IOException iex)
            {
                // Handler exceptions are caught so that a failing Disconnected subscriber cannot
                // escape the I/O callback; the original IOException is traced instead.
                try
                {
                    TcpClientLog.WriteError("{0} - Disconnected due to IOException '{1}'", ToString(), iex.Message);
                    if (Disconnected != null)
                        Disconnected(this, EventArgs.Empty);
                }
                catch (Exception)
                {
                    System.Diagnostics.Trace.WriteLine(iex.ToString());
                }
            }
            catch (Exception ex)
            {
                try
                {
                    TcpClientLog.WriteError("{0} - Disconnected due to Exception '{1}'", ToString(), ex.Message);
                    if (Disconnected != null)
                        Disconnected(this, EventArgs.Empty);
                }
                catch (Exception)
                {
                    System.Diagnostics.Trace.WriteLine(ex.ToString());
                }
            }
        }

        public void Close()
        {
            // A second call, or a call before any connection, returns without doing anything.
            if (_tcp == null)
                return;
            try
            {
                _stream?.Close();
            }
            catch (ObjectDisposedException ) { /* stream may have been closed */ }

            try
            {
                _tcp.Close();
            }
            catch (ObjectDisposedException ) { /* stream may have been closed */ }

            // Clearing _tcp is what makes a read completing after Close skip EndRead.
            _tcp = null;
            _stream = null;
        }

        /// <summary>
        /// This is valid only while connected, because _tcp is null before Connect and after Close.
        /// </summary>
        public IPEndPoint RemoteEndPoint { get { return (IPEndPoint)_tcp.Client.RemoteEndPoint; } }



        /// <summary>
        /// With disposing false only the flag is set; this class has no finalizer.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposedValue)
            {
                if (disposing)
                {
                    Close();

                }
            }

            _disposedValue = true;
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

    }
}
