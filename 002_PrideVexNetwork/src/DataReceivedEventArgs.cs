/*
 * Event arguments carrying a byte array, stored as given and set only here.
 */
using System;

namespace PrideVex.Network
{
    public class DataReceivedEventArgs : EventArgs
    {
        public DataReceivedEventArgs(byte[] data)
        {
            Data = data;
        }

        public byte[] Data { get; private set; }
    }
} 
