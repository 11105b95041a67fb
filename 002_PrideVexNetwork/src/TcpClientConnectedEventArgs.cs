/*
 * Event arguments that carry a connected TcpClient in a readonly field set by the constructor.
 */
using System;
using System.Net.Sockets;

namespace PrideVex.Network
{
    [Serializable]
    public class TcpClientConnectedEventArgs : EventArgs
    {
        public readonly TcpClient Client;  

        public TcpClientConnectedEventArgs(TcpClient client)
        {
            Client = client;
        }
    }
} 
