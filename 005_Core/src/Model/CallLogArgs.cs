/*
 * Event payload carrying call log entries, either wrapping one entry in a new list or keeping the
 * caller's list itself.
 */
using System;
using System.Collections.Generic;
using XScreenCloud.DTO;

namespace Core.Model
{
    public class CallLogArgs : System.EventArgs
    {
        public List<CallLogModel> CallLogs;

        public CallLogArgs( List<CallLogModel> callRecords )
        {
            CallLogs = callRecords;
        }

        public CallLogArgs( CallLogModel callRecord )
        {
            CallLogs = new List<CallLogModel>();
            CallLogs.Add( callRecord );
        }
    }
}
