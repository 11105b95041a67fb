/*
 * Carries one phone call's details and the recordings attached to it. The first constructor takes
 * every value, including the ID and start time. The second leaves the ID null and derives the
 * start time from the current clock and the call length.
 */
using System;
using System.Collections.Generic;

namespace XScreenCloud.DTO
{
    public class PhoneCallRecordDTO
    {
        public int? PhoneCallRecordID
        {
            get;
            set;
        }

        public DateTime StartTimeUTC
        {
            get;
            set;
        }

        public int CallLength
        {
            get;
            set;
        }

        public int Direction
        {
            get;
            set;
        }

        public string SipExtension
        {
            get;
            set;
        }

        public int LinePosition
        {
            get;
            set;
        }

        public bool Answered
        {
            get;
            set;
        }

        public bool OnAir
        {
            get;
            set;
        }
        
        public string Name
        {
            get;
            set;
        }

        public string Location
        {
            get;
            set;
        }

        public string Number
        {
            get;
            set;
        }

        public string Comment
        {
            get;
            set;
        }

        public int? DispositionID
        {
            get;
            set;
        }

        public int AlertLevel
        {
            get;
            set;
        }

        public string AlertComment
        {
            get;
            set;
        }

        public int Gender
        {
            get;
            set;
        }

        /// <summary>
        /// OptionalField lets formatters that honour it read serialized data that lacks Recordings;
        /// the initializer gives each constructed instance an empty list.
        /// </summary>
        [System.Runtime.Serialization.OptionalField()] 
        public List<RecordingDTO> Recordings = new List<RecordingDTO>();

        public PhoneCallRecordDTO()
        {
        }

        /// <summary>
        /// Arguments arrive as name, number, location, then gender before alert level, an order
        /// that differs from the property layout, so positional calls need care.
        /// </summary>
        public PhoneCallRecordDTO(int? id, DateTime startTime, int callLength, int direction, string sip, int linePosition, bool answered, bool onAir, string name, string number, string location, string comment, int? dispositionID, int genderLevel, int alertLevel, string alertComment = "")
        {
            PhoneCallRecordID = id;
            StartTimeUTC = startTime;
            CallLength = callLength;
            Direction = direction;
            SipExtension = sip;
            LinePosition = linePosition;
            Answered = answered;
            OnAir = onAir;
            Number = number;
            Name = name; 
            Location = location;
            Comment = comment;
            DispositionID = dispositionID;
            AlertLevel = alertLevel;
            // alertComment is an empty string when the caller omits it.
            AlertComment = alertComment;
            Gender = genderLevel;
        }

        public PhoneCallRecordDTO(int callLength, int direction, string sip, int linePos, bool answered, bool onAir, string name, string number, string location, string comment, int? dispositionID, int genderLevel, int alertLevel, string alertComment = "")
        {
            // The ID stays null here; only the other constructor sets it.
            PhoneCallRecordID = null;
            // The call is taken to end now, with CallLength in seconds: a callLength of 90 puts
            // the start 90 seconds before the current UTC time.
            StartTimeUTC = DateTime.UtcNow.AddSeconds(-callLength);
            CallLength = callLength;
            Direction = direction;
            SipExtension = sip;
            LinePosition = linePos;
            Answered = answered;
            OnAir = onAir;
            Number = number;
            Name = name; 
            Location = location;
            Comment = comment;
            DispositionID = dispositionID;
            AlertLevel = alertLevel;
            AlertComment = alertComment;
            Gender = genderLevel;
        }
    }
}
