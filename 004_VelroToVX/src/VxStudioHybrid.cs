/*
 * Holds one studio hybrid's send and receive channel numbers, its name and its state as public,
 * writable fields.
 */
using System;

namespace VelroTo.VX
{
    public class VxStudioHybrid
    {
        public Int32 SendChannel;
        public Int32 ReceiveChannel;
        public String Name;
        public VxHybridState State;

        /// <summary>
        /// Because this constructor is private, code outside the class must supply all four values
        /// to create an instance.
        /// </summary>
        private VxStudioHybrid()
        {
        }

        public VxStudioHybrid(Int32 sendChannel, Int32 receiveChannel, String name, VxHybridState state)
        {
            SendChannel = sendChannel;
            ReceiveChannel = receiveChannel;
            Name = name;
            State = state;
        }
    }
}
