/*
 * Event payload holding a received byte array, stored as the same array reference rather than a
 * copy.
 */
using System;

namespace Core.Model 
{
    public class DataReceivedArgs : System.EventArgs
    {
        public Byte[] DataReceived { get; set; }

        public DataReceivedArgs(Byte[] bytesReceived)
        {
            DataReceived = bytesReceived;
        }
    }
}
