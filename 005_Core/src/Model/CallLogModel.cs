using System;
using Newtonsoft.Json;
using System.Collections.Generic;
using XScreenCloud.DTO;

namespace Core.Model
{
    /// <summary>
    /// A telephony call log entry
    /// </summary>
    public class CallLogModel : ModelBase
    {
        /// <summary>
        /// The database record id, if this is null the record has not been saved to the server yet.
        /// </summary>
        public int? PhoneCallRecordID { get; set; }

        /// <summary>
        /// The time the call was started
        /// </summary>
        public DateTime StartTime { get; set; }

        /// <summary>
        /// The time the call lasted (in seconds) once it was put on air
        /// </summary>
        public int CallLength { get; set; }

        /// <summary>
        /// The direction of the call
        /// </summary>
        public CallDirection Direction { get; set; }

        /// <summary>
        /// The office extension of the console who handled the call
        /// </summary>
        public String SipExtension { get; set; }

        /// <summary>
        /// The line position on the brabevex that the call took place on.
        /// </summary>
        public int LinePosition { get; set; }

        /// <summary>
        /// did the caller ever go onair
        /// </summary>
        public Boolean Answered { get; set; }

        public Boolean OnAir { get; set; }
        
        /// <summary>
        /// The name of the caller
        /// </summary>
        public String Name { get; set; }

        /// <summary>
        /// The location of the caller
        /// </summary>
        public String Location { get; set; }

        /// <summary>
        /// The telephone number used to dial (without the office local prefix)
        /// </summary>
        public String Number { get; set; }
        
        /// <summary>
        /// A comment left by the screener
        /// </summary>
        public String Comment { get; set; }

        /// <summary>
        /// The ID of the disposition for the call (if relevant)
        /// </summary>
        public int? DispositionID { get; set; }

        /// <summary>
        /// The level of alertness required on this call
        /// </summary>
        public int? CautionLevel { get; set; }

        /// <summary>
        /// A description of why the caller was cautioned
        /// </summary>
        public String CautionComment { get; set; }

        /// <summary>
        /// The caller gender
        /// </summary>
        public GenderType Gender { get; set; }

        /// <summary>
        /// Recordings of this phone call.
        /// </summary>
        public List<RecordingModel> Recordings = new List<RecordingModel>();

        public CallLogModel()
        {
        }

        public CallLogModel(String number, DateTime startTime)
        {
            Number = number;
            StartTime = startTime;
        }

        public CallLogModel(PhoneCallRecordDTO DTO, String clientMac)
        {
            PhoneCallRecordID = DTO.PhoneCallRecordID;
            StartTime = DTO.StartTimeUTC.ToLocalTime();
            CallLength = DTO.CallLength;
            Direction = (CallDirection)DTO.Direction;
            SipExtension = DTO.SipExtension;
            LinePosition = (int)DTO.LinePosition;
            Answered = DTO.Answered;
            OnAir = DTO.OnAir;
            Name = DTO.Name;
            Location = DTO.Location;
            Number = DTO.Number;
            Comment = DTO.Comment;
            DispositionID = DTO.DispositionID;
            // This cast throws if AlertLevel is null, because CautionLevel is nullable but the
            // cast goes through Int32.
            CautionLevel = (Int32)DTO.AlertLevel;
            CautionComment = DTO.AlertComment;
            
            GenderType gender;
            // The gender is matched by enum name. An unmatched name leaves Gender at its default.
            if (Enum.TryParse(DTO.Gender.ToString(), out gender))
            {
                Gender = gender;
            }

            foreach (RecordingDTO recordDTO in DTO.Recordings)
            {
                RecordingModel record = new RecordingModel(recordDTO);
                // This throws if a recording has no ClientMac. Only recordings whose MAC exactly
                // matches this client's MAC are marked Local.
                record.Local = record.ClientMac.CompareTo(clientMac) == 0;
                Recordings.Add(record);
            }
        }
    }
}
