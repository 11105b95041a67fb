using XScreenCloud.DTO;
using System;

namespace Core.Model
{
    /// <summary>
    /// The recording 
    /// </summary>
    public class RecordingModel
    {
        /// <summary>
        /// Recording id on the server. Only valid of the local flag is false
        /// </summary>
        public Int32? RecordingID { get; set; }

        /// <summary>
        /// Phone record id the recording is associated with (if any)
        /// </summary>
        public Int32? PhoneCallRecordID { get; set; }

        /// <summary>
        /// the mac address of the client that made the recording (if not the local machine)
        /// </summary>
        public String ClientMac { get; set; }

        /// <summary>
        /// the name of the client that made this recording
        /// </summary>
        public String ClientName { get; set; }

        /// <summary>
        /// the file location where the recording is stored (stored on the client not the server)
        /// </summary>
        public String FileLocation { get; set; }

        /// <summary>
        /// the length of the recording
        /// </summary>
        public Int32 Length { get; set; }

        /// <summary>
        /// The start time of the actual recording
        /// </summary>
        public DateTime StartTime { get; set; }
        
        /// <summary>
        /// Flag to indicate if the recording was made locally or remotely
        /// </summary>
        public Boolean Local { get; set; }

        public RecordingModel()
        {
            
        }

        /// <summary>
        /// The server's UTC start time becomes local time. Local is not set here, so the caller has
        /// to decide it.
        /// </summary>
        public RecordingModel( RecordingDTO recordDTO )
        {
            RecordingID = recordDTO.RecordingID;
            PhoneCallRecordID = recordDTO.PhoneCallRecordID;
            ClientMac = recordDTO.ClientMac;
            ClientName = recordDTO.ClientName;
            FileLocation = recordDTO.FileLocation;
            // This is a straight copy of the recorder's length. No unit conversion happens
            // anywhere in this class.
            Length = recordDTO.Length;
            StartTime =  recordDTO.StartTimeUTC.ToLocalTime();
        }
    }
}
