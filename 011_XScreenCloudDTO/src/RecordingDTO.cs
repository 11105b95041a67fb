/*
 * Describes one recording: the client MAC and name, the file location, its length and start time,
 * and two nullable IDs. The three constructors differ only in how many of those IDs they take, and
 * each leaves the omitted ones null.
 */
using System;

namespace XScreenCloud.DTO
{
    public class RecordingDTO
    {
        public RecordingDTO()
        {
        }

        /// <summary>
        /// phoneCallRecord is stored as PhoneCallRecordID; both IDs may still be passed as null.
        /// </summary>
        public RecordingDTO(int? recordingID, int? phoneCallRecord, string clientMac, string clientName, 
                            string fileLocation, int length, DateTime start)
        {
            RecordingID = recordingID;
            PhoneCallRecordID = phoneCallRecord;
            ClientMac = clientMac;
            ClientName = clientName;
            FileLocation = fileLocation;
            Length = length;
            StartTimeUTC = start;
        }

        /// <summary>
        /// Takes the phone call record ID but not RecordingID, which stays null.
        /// </summary>
        public RecordingDTO(int? phoneCallRecord, string clientMac, string clientName, 
                            string fileLocation, int length, DateTime start)
        {
            RecordingID = null;
            PhoneCallRecordID = phoneCallRecord;
            ClientMac = clientMac;
            ClientName = clientName;
            FileLocation = fileLocation;
            Length = length;
            StartTimeUTC = start;
        }

        /// <summary>
        /// Takes neither ID, so RecordingID and PhoneCallRecordID both start null.
        /// </summary>
        public RecordingDTO(string clientMac, string clientName, 
                            string fileLocation, int length, DateTime start)
        {
            RecordingID = null;
            PhoneCallRecordID = null;
            ClientMac = clientMac;
            ClientName = clientName;
            FileLocation = fileLocation;
            Length = length;
            StartTimeUTC = start;
        }

        public int? RecordingID
        {
            get;
            set;
        }

        public int? PhoneCallRecordID
        {
            get;
            set;
        }

        public string ClientMac
        {
            get;
            set;
        }

        public string ClientName
        {
            get;
            set;
        }

        public string FileLocation
        {
            get;
            set;
        }

        public int Length
        {
            get;
            set;
        }

        public DateTime StartTimeUTC
        {
            get;
            set;
        }
    }
}
