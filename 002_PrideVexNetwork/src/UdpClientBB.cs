/*
 * Wraps a UdpClient bound to a local port and raises DataReceived for each non-empty datagram
 * through a receive loop started in the constructor. Sends go out either blocking or
 * asynchronously with DataSent carrying caller state. Close disposes the socket and nulls the
 * field, which ends the loop. Dispose and the finalizer both go through Close.
 */
using System;
using System.ComponentModel;
using System.Net;
using System.Net.Sockets;

namespace PrideVex.Network
{
    public class UdpClientBB : IDisposable
    {
        internal static SwitchLog UdpClientLog = new SwitchLog("UdpClient", "UdpClient", System.Diagnostics.TraceLevel.Info, Log.Instance);

        private UdpClient _Udp;

        public event EventHandler<DataReceivedEventArgs> DataReceived;
        public event EventHandler<DataSentEventArgs> DataSent;

        private bool disposedValue;

        /// <summary>
        /// LicenseManager.Validate throws when no valid license is available, so the socket is
        /// never created then. Port 0 lets the OS pick a port, which LocalEndPoint then reports.
        /// </summary>
        public UdpClientBB(int port)
        {
            LicenseManager.Validate(typeof(UdpClientBB));
            _Udp = new UdpClient(port);
            _Udp.BeginReceive(DataReceivedAsync, null);
        }

        public IPEndPoint LocalEndPoint { get { return (IPEndPoint)_Udp.Client.LocalEndPoint; } }

        /// <summary>
        /// The sender's endpoint is dropped, because DataReceivedEventArgs carries only the bytes.
        /// </summary>
        private void DataReceivedAsync(IAsyncResult ar)
        {
            try
            {
                if (_Udp == null)
                {
                    UdpClientLog.WriteWarning(ToString() + " - not connected - aborting received data");
                    return;
                }
            }
            catch (Exception ex)
            {
                Log.General.WriteLine(ex.ToString());
                return;
            }

            try
            {
                IPEndPoint remoteEp = null;

                Byte[] data = _Udp.EndReceive(ar, ref remoteEp);
                // An empty datagram is skipped without an event, but the loop still re-arms below.
                if (data != null && data.Length > 0)
                {
                    if (DataReceived != null)
                        DataReceived(this, new DataReceivedEventArgs(data));
                }
                // The null-conditional covers a Close that ran inside a DataReceived handler.
                _Udp?.BeginReceive(DataReceivedAsync, null);
            }
            catch (System.ObjectDisposedException)
            {
                //ignore
            }
            catch (System.Threading.ThreadAbortException)
            {
                //ignore
            }
            catch (Exception ex)
            {
                // Any other receive error is logged and a new receive is started, so one failed
                // datagram does not end the loop.
                try
                {
                    UdpClientLog.WriteError("{0} - {1}", ToString(), ex.Message);
                    //wait for more traffic
                    _Udp.BeginReceive(DataReceivedAsync, null);
                }
                catch (Exception exx)
                {
                    Log.General.WriteLine(exx.ToString());
                }
            }
        }

        public void SendPacket(byte[] dgram, IPEndPoint ipEndPoint)
        {
            // Sends one datagram of the whole array to the given endpoint, blocking until it is
            // handed to the socket.
            _Udp.Send(dgram, dgram.Length, ipEndPoint);
        }

        public void SendPacketAsync(byte[] dgram, IPEndPoint ipEndPoint, object state)
        {
            _Udp.BeginSend(dgram, dgram.Length, ipEndPoint, SendPacketComplete, state);
        }
        /// <summary>
        /// A failed EndSend is logged only, and DataSent is not raised for it.
        /// </summary>
        private void SendPacketComplete(IAsyncResult ar)
        {
            try
            {
                _Udp.EndSend(ar);
                UdpClientLog.WriteVerbose(ToString() + " - SendPacketComplete");

                if (DataSent != null)
                    DataSent(this, new DataSentEventArgs(ar.AsyncState));
            }
            catch (Exception ex)
            {
                Log.General.WriteError("{0} - SendPacketComplete failed - {1}", ToString(), ex.Message);
            }
        }

        public void Close()
        {
            // Safe to repeat, since a null field is skipped. Closing also makes a pending receive
            // complete with ObjectDisposedException, which ends the loop silently.
            _Udp?.Close();
            _Udp = null;
        }
#region IDisposable Support

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    Close();
                }
            }
            disposedValue = true;
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Closes the socket even when Dispose was never called.
        /// </summary>
        ~UdpClientBB()
        {
            Close();
        }
#endregion

    }

}
