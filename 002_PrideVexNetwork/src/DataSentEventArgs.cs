/*
 * Event arguments wrapping one arbitrary state object, set only by the constructor.
 */
using System;

namespace PrideVex.Network
{
    public class DataSentEventArgs : EventArgs
    {
        public DataSentEventArgs(object state)
        {
            State = state;
        }

        public object State { get; private set; }
    }
} 
