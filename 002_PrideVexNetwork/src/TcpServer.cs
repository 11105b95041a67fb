/*
 * Listens for TCP connections on one port across all IPv4 interfaces and runs an accept loop. Each
 * completed accept raises ClientConnected with the new TcpClient and then posts the next accept. A
 * failed accept or a throwing handler is logged without ending the loop. Close stops the listener
 * and sets _disposed so that the accept callback triggered by stopping exits without re-posting.
 */
using System;
using System.Net;
using System.Net.Sockets;

namespace PrideVex.Network
{
    public class TcpServer : IDisposable
    {
        private bool _disposed;
        private TcpListener _listener;
        private readonly string _label;
        public EventHandler<TcpClientConnectedEventArgs> ClientConnected;

        public TcpServer(int port, string label)
        {
            if (Log.General != null) Log.General.WriteLine("Starting up '{0}' Tcp listener on port {1}", label, port);
            _label = label;
            _listener = new TcpListener(IPAddress.Any, port);
            _listener.Start();
            // Only one accept is ever pending. The callback posts the next one, so the loop exists
            // only while that chain continues.
            _listener.BeginAcceptTcpClient(AcceptTcpClient, null);
        }

        private void AcceptTcpClient(IAsyncResult ar)
        {
            try
            {
                // Stopping the listener completes the pending accept, and this check keeps that
                // callback from calling EndAccept or posting another accept.
                if (_listener == null || _disposed) return;
                TcpClient tcp;
                try
                {
                    tcp = _listener.EndAcceptTcpClient(ar);
                }
                catch (SocketException e)
                {
                    // A failed accept does not end the loop. The next accept is posted here.
                    Log.General.WriteError("{0} - {1}", ToString(), e.ToString());
                    _listener.BeginAcceptTcpClient(AcceptTcpClient, null);
                    return;
                }
                
                try
                {
                    ClientConnected?.Invoke(this, new TcpClientConnectedEventArgs(tcp));
                }
                catch (Exception e)
                {
                    Log.General.WriteError("{0} - {1}", ToString(), e.ToString());
                }
                // Posted after the handlers return, so a slow ClientConnected handler delays the
                // next accept.
                _listener.BeginAcceptTcpClient(AcceptTcpClient, null);
            }
            catch (Exception exception)
            {
                Log.General.WriteError("{0} - {1}", ToString(), exception.ToString());
            }
        }

        public void Dispose()
        {
            Dispose(true);
        }

        public void Close()
        {
            try
            {
                if (_listener == null)
                    return;
                // Set before Stop, so the callback that Stop triggers already sees the server as
                // closed.
                _disposed = true;
                _listener.Stop();
                _listener = null;
                Log.General.WriteLine("{0} - Tcp server closed.", ToString());
            }
            catch (Exception e)
            {
                Log.General.WriteError(e.Message);
            }
        }

        /// <summary>
        /// Close itself also sets _disposed, so Close followed by Dispose leaves the listener
        /// stopped exactly once.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
                if (disposing)
                {
                    Close();
                }
            _disposed = true;
        }

        public override string ToString()
        {
            return $"TcpServer - {_label}";
        }
    }
}
