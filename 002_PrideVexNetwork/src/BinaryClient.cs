/*
 * Sends and receives length-framed messages over one TCP connection. Each outgoing message gets a
 * 4-byte big-endian unsigned length in front of it. Incoming bytes arrive through chained one-byte
 * asynchronous reads and collect in _receivedBuffer. StripPacketLength consumes the length header,
 * and DataReceived raises Data once per complete payload before issuing the next read. The two
 * methods share the parse state in _receivedBuffer and _expectedPacketLength. End of stream, read
 * errors, an oversized header and a third failed framed write all end in a call to Disconnected.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace PrideVex.Network
{
    public class BinaryClient
    {
        /// <summary>
        /// Each BeginRead asks for a single byte, so DataReceived runs once per received byte. The
        /// framing loop does not depend on this size.
        /// </summary>
        private const int ReceiveBufferSize = 1;
        private readonly IPEndPoint _remoteEndPoint;
        /// <summary>
        /// Target of the pending read; StartReading allocates a fresh array before every BeginRead.
        /// </summary>
        private byte[] _byReceived;
        /// <summary>
        /// Time of the last successful framed write, used to space writes out. Its default value is
        /// far in the past, so the first send never waits.
        /// </summary>
        private DateTime _lastDataSent;
        /// <summary>
        /// Bytes received but not yet delivered, with any consumed length header already removed.
        /// It is null until the first byte arrives.
        /// </summary>
        private List<byte> _receivedBuffer;
        /// <summary>
        /// Payload length of the message being assembled; 0 means no header has been consumed yet.
        /// </summary>
        private int _expectedPacketLength;
        private NetworkStream _netStrm;
        private TcpClient _tcp;

        /// <summary>
        /// Wraps an already connected TcpClient: 1 s send and receive timeouts, Nagle disabled, and
        /// the remote endpoint captured. With startListeningNow the constructor itself may block up
        /// to about 5 s in WaitForData.
        /// </summary>
        public BinaryClient(TcpClient tcpclient, bool startListeningNow, int sendBufferSize)
        {
            Thread.Sleep(200);
            _tcp = tcpclient;
            _tcp.ReceiveTimeout = 1000;
            _tcp.SendTimeout = 1000;
            _tcp.SendBufferSize = sendBufferSize;
            _tcp.NoDelay = true;
            _remoteEndPoint = (IPEndPoint)tcpclient.Client.RemoteEndPoint;
            // ReSharper disable once PossiblyMistakenUseOfParamsMethod
            _netStrm = _tcp.GetStream();
            if (startListeningNow)
                StartListening(true);
        }
        /// <summary>
        /// Connects out to address:iPort. If connecting or starting to listen throws, the TcpClient
        /// is closed and set to null before the exception is rethrown.
        /// </summary>
        public BinaryClient(IPAddress address, int iPort, bool startListeningNow, int sendBufferSize)
        {
            try
            {
                _remoteEndPoint = new IPEndPoint(address, iPort);
                _tcp = new TcpClient
                {
                    SendTimeout = 1000,
                    ReceiveTimeout = 1000,
                    SendBufferSize = sendBufferSize,
                    NoDelay = true
                };
                _tcp.Connect(_remoteEndPoint);
                _netStrm = _tcp.GetStream();
                if (startListeningNow)
                    StartListening(true);
            }
            catch
            {
                if (_tcp != null)
                {
                    // The stream is only closed while connected, because TcpClient.GetStream
                    // throws on a socket that is not connected.
                    if (_tcp.Connected)
                        // ReSharper disable once PossiblyMistakenUseOfParamsMethod
                        _tcp.GetStream().Close(1000);
                    _tcp.Close();
                    _tcp = null;
                }
                throw;
            }
        }

        public IPEndPoint RemoteEndPoint => _remoteEndPoint;
        public Stream Stream => _netStrm;

        public event DataEventHandler Data;
        /// <summary>
        /// A public delegate field rather than an event, so outside code can assign it or invoke it
        /// directly.
        /// </summary>
        public EventHandler Disconnected;

        /// <summary>
        /// Both references are nulled even when closing throws. Afterwards IsConnected returns
        /// false and a pending read callback stops at its null check.
        /// </summary>
        public void Close()
        {
            try
            {
                _netStrm?.Close();
                _tcp?.Close();
            }
            catch (Exception ex)
            {
                Log.General.WriteError(ex.Message);
            }
            finally
            {
                _netStrm = null;
                _tcp = null;
            }
        }

        public bool IsConnected()
        {
            return _tcp != null && _tcp.Connected;
        }

        /// <summary>
        /// With waitForDataFirst the caller blocks until data is available or about 5 s pass, then
        /// the read chain starts either way.
        /// </summary>
        public void StartListening(bool waitForDataFirst)
        {
            if (waitForDataFirst)
                WaitForData();
            StartReading();
        }

        public void SendData(string data)
        {
            SendData(Encoding.UTF8.GetBytes(data));
        }

        public void SendDataASCII(string data)
        {
            SendData(Encoding.ASCII.GetBytes(data));
        }

        /// <summary>
        /// sends data as is, doesnt add length
        /// </summary>
        /// <param name="data"></param>
        public void SendDataRaw(byte[] data)
        {
            try
            {
                _netStrm.Write(data, 0, data.Length);
            }
            catch (Exception ex)
            {
                Log.General.WriteError(ex.ToString());
                // Any write failure, including a null stream after Close, is logged and reported
                // as a disconnect; no length is added and there is no retry.
                Disconnected?.Invoke(this, EventArgs.Empty);
            }
        }

        public void SendData(byte[] data)
        {
            try
            {
                // For a 300-byte payload, GetBytes on a little-endian host gives 2C 01 00 00;
                // after the reverse the wire header is 00 00 01 2C.
                byte[] dataLengthBytes = BitConverter.GetBytes(Convert.ToUInt32(data.Length));
                if (BitConverter.IsLittleEndian)
                    Array.Reverse(dataLengthBytes);

                // Header and payload are joined into one buffer so each attempt writes the frame
                // with a single Write call.
                using (MemoryStream dataWithLength = new MemoryStream())
                {
                    dataWithLength.Write(dataLengthBytes, 0, dataLengthBytes.Length);
                    dataWithLength.Write(data, 0, data.Length);
                    const int MAX_ATTEMPTS = 3;
                    // Up to three attempts, 250 ms apart. Only IOExceptions are retried.
                    for (int attempt = 1; attempt <= MAX_ATTEMPTS; attempt++)
                    {
                        try
                        {
                            // Locking the stream makes concurrent SendData calls write whole
                            // frames one after another, and it also guards _lastDataSent.
                            lock (_netStrm)
                            {
                                // If the previous frame went out under 50 ms ago, the sender waits
                                // a full 50 ms. For example, a send 10 ms after the last one still
                                // sleeps 50 ms.
                                if (_lastDataSent.AddMilliseconds(50) > DateTime.Now)
                                    Thread.Sleep(50);
                                _netStrm.Write(dataWithLength.ToArray(), 0, Convert.ToInt32(dataWithLength.Length));
                                _lastDataSent = DateTime.Now;
                            }
                            break;
                        }
                        catch (IOException ioe)
                        {
                            Log.General.WriteWarning("{0} - SendData - attempt {1} - {2}", ToString(), attempt, ioe.ToString());
                            if (ioe.InnerException != null)
                                Log.General.WriteWarning("{0} - Innerex:{1}", ToString(), ioe.InnerException.ToString());
                            // After the third failure the frame is dropped and the peer is treated
                            // as gone.
                            if (attempt == MAX_ATTEMPTS)
                            {
                                //lets assume they've gone
                                Disconnected?.Invoke(this, EventArgs.Empty);
                            }
                            else
                                Thread.Sleep(250);
                        }
                        catch (NullReferenceException)
                        {
                            // A null stream mid-send is taken as a concurrent Close. Retrying
                            // stops without raising Disconnected.
                            Log.General.WriteWarning("{0} - SendData - Client disconnected during sendData", ToString());
                            break;
                        }
                    }
                }
                // ReSharper disable once PossiblyMistakenUseOfParamsMethod
                _netStrm?.Flush();
            }
            catch (Exception ex)
            {
                // Failures outside the retry loop, such as a null data array, are only logged.
                Log.General.WriteLine("An error occurred trying to send data to client {0} - {1}", ToString(), ex.ToString());
            }
        }

        public override string ToString()
        {
            // This text labels the client in every log line of this class.
            return RemoteEndPoint == null
                 ? "Not connected"
                 : RemoteEndPoint.ToString();
        }

        /// <summary>
        /// Polls every 10 ms until data is available or about 5000 ms of Environment.TickCount have
        /// passed. It returns the same way in both cases.
        /// </summary>
        private void WaitForData()
        {
            if (_netStrm.DataAvailable)
                return;
            float timeoutTick = Environment.TickCount;
            while (!_netStrm.DataAvailable && timeoutTick + 5000 > Environment.TickCount)
            {
                Thread.Sleep(10);
            }
        }

        /// <summary>
        /// When at least 4 bytes are buffered, reads them as the big-endian payload length and
        /// removes them. Otherwise it leaves the length at 0 so a later byte retries.
        /// </summary>
        private void StripPacketLength()
        {
            //try to avoid weird nullreferenceexception in logsystem when shutting down app
            if (Log.General == null)
                return;
            try
            {
                if (_receivedBuffer.Count >= 4)
                {
                    // The bytes are reversed for BitConverter. On a little-endian host, 00 00 01
                    // 2C becomes 2C 01 00 00, which reads as 300.
                    List<byte> lengthBuffer = new List<byte> { _receivedBuffer[3], _receivedBuffer[2], _receivedBuffer[1], _receivedBuffer[0] };
                    // Convert.ToInt32 throws for headers above int.MaxValue, and DataReceived then
                    // reports a disconnect.
                    _expectedPacketLength = Convert.ToInt32(BitConverter.ToUInt32(lengthBuffer.ToArray(), 0));
                    // A length this big is refused: reading stops and the client reports itself
                    // disconnected, rather than buffering whatever the peer sends.
                    if (_expectedPacketLength > 101000)
                        throw new InvalidDataException(string.Format("{0} - expected packet length is too big ({1} bytes)", ToString(), _expectedPacketLength));
                    //remove the length bytes from the front of the received buffer
                    _receivedBuffer.RemoveRange(0, 4);
                    // The level check skips building the log arguments unless verbose tracing is
                    // on.
                    if (Log.General.Level == System.Diagnostics.TraceLevel.Verbose)
                        Log.General.WriteVerbose("{0} - expected packet length is {1} bytes ({2} bytes buffered)", ToString(), _expectedPacketLength, _receivedBuffer.Count);
                }
                else
                {
                    if (Log.General.Level == System.Diagnostics.TraceLevel.Verbose)
                        Log.General.WriteVerbose("{0} - received buffer too short ({1}) - not calulating packet length", ToString(), _receivedBuffer.Count);
                    _expectedPacketLength = 0;
                }
            }
            catch (Exception)
            {
                // Dumps the buffered bytes as hex before rethrowing to DataReceived, which logs
                // again and raises Disconnected.
                Log.General.WriteError("{0} - StripPacketLength - Received buffer length:{1} ({2})", ToString(), _receivedBuffer.Count, BitConverter.ToString(_receivedBuffer.ToArray()));
                throw;
            }
        }

        /// <summary>
        /// Handlers receive only the payload; the 4-byte header is never included.
        /// </summary>
        public delegate void DataEventHandler(BinaryClient client, byte[] data);

        /// <summary>
        /// Arms one asynchronous read with DataReceived as its callback. A null stream ends the
        /// chain silently, and exceptions are logged without raising Disconnected.
        /// </summary>
        private void StartReading()
        {
            try
            {
                _byReceived = new byte[ReceiveBufferSize];
                // ReSharper disable once PossiblyMistakenUseOfParamsMethod
                _netStrm?.BeginRead(_byReceived, 0, ReceiveBufferSize, DataReceived, null);
            }
            catch (Exception ex)
            {
                Log.General.WriteLine("An error occurred trying to read incoming data from client {0} - {1}", ToString(), ex.ToString());
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread for each completed read. It appends the bytes, extracts a
        /// header if none is pending, delivers every complete payload, and only then starts the
        /// next read.
        /// </summary>
        private void DataReceived(IAsyncResult ar)
        {
            try
            {  // ReSharper disable once PossiblyMistakenUseOfParamsMethod
                // After Close has nulled the stream, this returns without re-arming, which ends
                // the read chain.
                if (_netStrm == null || !_netStrm.CanRead)
                    return;
                int byteCount = _netStrm.EndRead(ar);
                if (byteCount > 0)
                {
                    // Both branches append the new bytes. A header is only parsed when none is
                    // already pending, so payload bytes are never mistaken for a length.
                    if (_receivedBuffer == null)
                    {
                        _receivedBuffer = new List<byte>();
                        //byte 0 received here
                        for (int i = 0; i < byteCount; i++)
                        {
                            _receivedBuffer.Add(_byReceived[i]);
                        }
                        StripPacketLength();
                    }
                    else
                    {
                        for (int i = 0; i < byteCount; i++)
                        {
                            _receivedBuffer.Add(_byReceived[i]);
                        }

                        if (_expectedPacketLength == 0)
                        {
                            StripPacketLength();
                        }
                    }
                    // Delivers whole payloads as they become complete. With header 00 00 00 03
                    // followed by AA BB CC, the length becomes 3 after the fourth byte, and the
                    // seventh byte triggers Data with AA BB CC. A header of 0 never raises Data.
                    while (_receivedBuffer.Count >= _expectedPacketLength && _expectedPacketLength > 0)
                    {
                        List<byte> data = new List<byte>();
                        for (int i = 0; i < _expectedPacketLength; i++)
                        {
                            data.Add(_receivedBuffer[i]);
                        }
                        Data?.Invoke(this, data.ToArray());
                        // An exact fit means nothing is left over, so the parse state resets to
                        // wait for the next header.
                        if (_receivedBuffer.Count == _expectedPacketLength)
                        {
                            _receivedBuffer.Clear();
                            _expectedPacketLength = 0;
                            break;
                        }
                        // Surplus bytes start the next frame, so they keep their place and are
                        // parsed as a header.
                        _receivedBuffer.RemoveRange(0, _expectedPacketLength);
                        StripPacketLength();
                    }
                    // The next read is armed only after processing, so callbacks never overlap on
                    // the shared buffer state.
                    StartReading();
                }
                else
                {
                    Disconnected?.Invoke(this,EventArgs.Empty);
                }
            }
            catch (Exception ex)
            {
                // ObjectDisposedException and IOException are expected when the socket closes and
                // go unlogged. Every other error is logged, and a disconnect is raised in both
                // cases.
                if (ex is ObjectDisposedException || ex is IOException)
                    Disconnected?.Invoke(this, EventArgs.Empty);
                else
                {
                    Log.General.WriteError("An general error occurred receiving data from client {0} {1}", ToString(), ex.ToString());
                    Disconnected?.Invoke(this, EventArgs.Empty);
                }
            }
        }

    }
} 
