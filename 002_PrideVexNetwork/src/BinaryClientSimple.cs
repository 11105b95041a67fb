/*
 * Sets up a TCP connection the same way as BinaryClient but without framing. SendData writes bytes
 * exactly as given and flushes. Each one-byte asynchronous read is handed straight to Data. Reads
 * chain through StartReading and DataReceived until end of stream or an IO or disposed error
 * raises Disconnected; other errors are only logged and end the chain. Send errors are logged and
 * never raise Disconnected.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace PrideVex.Network
{
    public class BinaryClientSimple
    {
        public delegate void DataEventHandler(BinaryClientSimple client, byte[] data);

        public delegate void DisconnectedEventHandler();

        /// <summary>
        /// One byte per read, so each Data call carries a one-element array.
        /// </summary>
        private const int ReceiveBufferSize = 1;
        private TcpClient _tcp;
        private NetworkStream _netStrm;
        private readonly IPEndPoint _remoteEndPoint;
        /// <summary>
        /// The array handed to Data is never refilled, because StartReading allocates a new one
        /// before the next read.
        /// </summary>
        private byte[] _byReceived;

        /// <summary>
        /// Defaults: no listening yet and an 8192-byte send buffer. With startListeningNow the
        /// constructor may block up to about 5 s.
        /// </summary>
        public BinaryClientSimple(TcpClient tcpclient, bool startListeningNow = false, int sendBufferSize = 8192)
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
        /// If connecting fails, the TcpClient is closed and set to null before the exception is
        /// rethrown.
        /// </summary>
        public BinaryClientSimple(IPAddress address, int iPort, bool startListeningNow, int sendBufferSize)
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

        public event DataEventHandler Data;
        public event DisconnectedEventHandler Disconnected;

        public void Close()
        {
            try
            {
                _netStrm?.Close();
                _tcp?.Close();
            }
            catch (Exception ex)
            {
                // Only the stack trace is logged, not the exception message.
                Log.General.WriteError(ex.StackTrace);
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

        public void StartListening(bool waitForDataFirst = false)
        {
            if (waitForDataFirst)
                WaitForData();
            StartReading();
        }

        public void SendData(string data)
        {
            SendData(Encoding.UTF8.GetBytes(data));
        }

        /// <summary>
        /// Writes the bytes unchanged with no length prefix and flushes. Any failure is logged by
        /// stack trace only.
        /// </summary>
        public void SendData(byte[] data)
        {
            try
            {
                _netStrm.Write(data, 0, data.Length);
                _netStrm.Flush();
            }
            catch (Exception ex)
            {
                Log.General.WriteError(ex.StackTrace);
            }
        }

        public override string ToString()
        {
            return RemoteEndPoint.ToString();
        }
        /// <summary>
        /// Polls every 10 ms for up to about 5000 ms of Environment.TickCount.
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


        private void StartReading()
        {
            try
            {
                _byReceived = new byte[ReceiveBufferSize];
                _netStrm.BeginRead(_byReceived, 0, ReceiveBufferSize, DataReceived, null);
            }
            catch (Exception ex)
            {
                Log.General?.WriteError(ex.ToString());
            }
        }

        private void DataReceived(IAsyncResult ar)
        {
            try
            {
                // A null or unreadable stream returns without re-arming and without raising
                // Disconnected.
                if (_netStrm != null && _netStrm.CanRead)
                {
                    int byteCount = _netStrm.EndRead(ar);
                    // The handler is copied to a local before the null check and the call.
                    DataEventHandler handler = Data;
                    if (byteCount > 0)
                    {
                        // The whole read buffer is passed. Since it holds one byte and byteCount
                        // is positive, that is exactly the byte received.
                        handler?.Invoke(this, _byReceived);
                        StartReading();
                    }
                    else
                        Disconnected?.Invoke();
                }
            }
            catch (Exception ex)
            {
                // Closed-socket errors raise Disconnected. Anything else is logged, and the read
                // chain stops without a disconnect notice.
                if (ex is ObjectDisposedException || ex is IOException)
                    Disconnected?.Invoke();
                else
                    Log.General?.WriteError(ex.ToString());
            }
        }

    }


} 
