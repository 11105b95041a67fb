/*
 * Event payload holding phone call record DTOs. The single-record constructor builds a new
 * one-item list, while the list constructor keeps the caller's list, so both share later changes.
 */
using System;
using System.Collections.Generic;
using XScreenCloud.DTO;

namespace Core.Model
{
    public class CallLogDTOArgs: System.EventArgs
    {
        public List<PhoneCallRecordDTO> CallLogs;

        public CallLogDTOArgs(PhoneCallRecordDTO callRecord)
        {
            CallLogs = new List<PhoneCallRecordDTO>();
            CallLogs.Add(callRecord);
        }

        public CallLogDTOArgs(List<PhoneCallRecordDTO> callRecords)
        {
            CallLogs = callRecords;
        }
    }
}
