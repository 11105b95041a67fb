using System;
using System.Linq;

namespace VelroTo.VX
{
    /// <summary>
    /// Carries one line's state as reported by the studio; every property is set only through the
    /// constructors.
    /// </summary>
    public class VxStudioLineStateChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Gets a value indicating whether busy mode is active to disable automatic calling on STAND_BY lines.
        /// </summary>		

        public bool IsBusy { get; private set; }

        /// <summary>
        /// Gets the line number.
        /// </summary>		
        public int Line { get; private set; }

        /// <summary>
        /// Gets the line state.
        /// </summary>		
        public VxLineState LineState { get; private set; }

        /// <summary>
        /// Gets the call state.
        /// </summary>		
        public VxCallState CallState { get; private set; }

        /// <summary>
        /// Gets the hybrid number, whose parameters (like VXID, URL.CALLER) are filled in.This variable is reserved for Conference Controllers and shall be ignored by any VX Applications.
        /// </summary>		
        public int Hybrid { get; private set; }

        /// <summary>
        /// Gets the name of remote party. It can be a VX phone number, a name or "selection" – when the remote party wasn’t specified yet.
        /// </summary>		
        public string Remote { get; private set; }

        /// <summary>
        /// Gets the direction of calls from the point of view of the line, i.e. CALLER is a remote party.
        /// </summary>		
        public string Direction { get; private set; }

        /// <summary>
        /// Gets the hardware port number, on which given line is connected.
        /// </summary>		
        public int Port { get; private set; }

        /// <summary>
        /// Gets the IP Port cause of event.
        /// </summary>		
        public int Cause { get; private set; }

        /// <summary>
        /// Empty string when the shorter constructor is used.
        /// </summary>
        public string CallerID { get; private set; }

        public string OwnerIP { get; private set; }

        /// <summary>
        /// Leaves CallerID and OwnerIP as empty strings rather than null, so readers can use them
        /// without a null check.
        /// </summary>
        public VxStudioLineStateChangedEventArgs(int line, VxLineState lineState, VxCallState callState, int hybrid, string remote, string direction, int port, int cause, bool isBusy)
        {
            Line = line;
            LineState = lineState;
            CallState = callState;
            Hybrid = hybrid;
            Remote = remote;
            Direction = direction;
            Cause = cause;
            Port = port;
            IsBusy = isBusy;
            CallerID = "";
            OwnerIP  = "";
        }

        /// <summary>
        /// ownerIP is required here; callerID defaults to an empty string when omitted.
        /// </summary>
        public VxStudioLineStateChangedEventArgs(int line, VxLineState lineState, VxCallState callState, int hybrid, string remote, string direction, int port, int cause, bool isBusy, string ownerIP, string callerID = "")
        {
            Line = line;
            LineState = lineState;
            CallState = callState;
            Hybrid = hybrid;
            Remote = remote;
            Direction = direction;
            Cause = cause;
            Port = port;
            IsBusy = isBusy;
            CallerID = callerID;
            OwnerIP = ownerIP;
        }

        /// <summary>
        /// “IDLE” – line is not in call,
        ///"RINGING_IN" – line captured, ringing incoming call, waiting for action,
        ///"SEIZED" – line captured, waiting for action,
        ///"ON_AIR" - line is in call, with audio connected to output,
        ///"ON_HANDSET" - line is in call with audio connected to studio handset,
        ///"ON_HOLD" - line is in call, with audio not connected to output,
        ///"ON_HOLD_READY" - line is in call, with audio not connected to output, but phone line on hold is fully operational, waiting for action, e.g. with a remote party hanging one low quality airbreak from the ready to go line,
        ///"ON_AIR_LOCKED" – line can't be modified because there is on-air conference on it,
        ///"BUSY" – line is occupied and reserved for site's internal usage e.g. active mobile/IP phone connection inside the site or LIVETO recording.This state can't be changed.
        /// </summary>
        public enum VxLineState
        {
            /// <summary>
            /// Member names must match the server's state text exactly, because VxStudioMaster
            /// converts it with a case-sensitive Enum.Parse. Renaming a member makes that state
            /// unparseable. IDLE is first, so it is the default value.
            /// </summary>
            IDLE,
            RINGING_IN,
            SEIZED,
            ON_AIR,
            ON_HANDSET,
            ON_HOLD,
            ON_HOLD_READY,
            ON_AIR_LOCKED,
            BUSY,
            SEIZED_EW,
            ON_HANDSET_EW,
            USED_EW,
            ON_AIR_BUSY,
            /// <summary>
            /// Inserting a member anywhere but the end shifts the numeric value of every member
            /// after it.
            /// </summary>
            NONE
        }

        /// <summary>
        /// "IDLE" – line is not in call,
        ///"DIALING" – when control application makes outcoming call and waits for selecting hybrids,
        ///"RINGING_OUT" – waiting for remote party to pick up outgoing call,
        ///"RINGING_IN" – ringing incoming call, either on physical phone line, VoIP or VoIP H323 / SIP GK registered number,
        ///"ACCEPTING" – call that was ringing was accepted, application is allocating audio path between phone line and hybrid,
        ///"ESTABLISHED" - line is busy with normal phone call,
        ///"TERMINATED" – call was ended AND audio path was deallocated,
        /// </summary>
        public enum VxCallState
        {
            /// <summary>
            /// Parsed by name from the second field of each line entry in VxStudioMaster, with the
            /// same case-sensitive match. IDLE is the default value.
            /// </summary>
            IDLE,
            DIALING,
            RINGING_OUT,
            RINGING_IN,
            ACCEPTING,
            ESTABLISHED,
            TERMINATED,
            NONE
        }
    }
}
