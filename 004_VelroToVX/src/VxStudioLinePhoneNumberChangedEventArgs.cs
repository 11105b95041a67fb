/*
 * Event data for a line's phone number change, carrying the line number, a direction string, the
 * number and the caller ID.
 */
using System;

namespace VelroTo.VX
{
    public class VxStudioLinePhoneNumberChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Direction comes second in the arguments, before phoneNumber and callerID, even though
        /// the properties list it last.
        /// </summary>
        public VxStudioLinePhoneNumberChangedEventArgs(Int32 lineNumber, String direction, String phoneNumber, String callerID)
        {
            LineNumber = lineNumber;
            PhoneNumber = phoneNumber;
            CallerID = callerID;
            Direction = direction;
        }

        public String PhoneNumber { get; private set; }
        public String CallerID { get; private set; }
        public Int32 LineNumber { get; private set; }
        public String Direction { get; private set; }
    }
}
