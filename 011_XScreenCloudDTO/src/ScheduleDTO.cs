/*
 * Describes a named schedule entry tied to a BrabevexMac, a studio and a show, with a start time
 * and a repeat flag. The constructors either set every field including the ID or leave the ID
 * null.
 */
using System;

namespace XScreenCloud.DTO
{
    public class ScheduleDTO
    {
        public int? ID
        {
            get;
            set; 
        }

        public string BrabevexMac
        {
            get;
            set;
        }

        public string StudioName
        {
            get;
            set;
        }

        public string ShowName
        {
            get;
            set;
        }

        public DateTime StartTime
        {
            get;
            set;
        }

        public string ScheduleName
        {
            get;
            set;
        }

        public bool Repeat
        {
            get;
            set;
        }

        /// <summary>
        /// Strings start empty rather than null, and StartTime starts at DateTime.MinValue, which
        /// is what new DateTime() produces.
        /// </summary>
        public ScheduleDTO()
        {
            ID = null;
            BrabevexMac = "";
            StudioName = "";
            ShowName = "";
            StartTime = new DateTime();
            ScheduleName = "";
            Repeat = false;
        }

        /// <summary>
        /// scheduleID is a plain int, so this constructor always sets ID.
        /// </summary>
        public ScheduleDTO(int scheduleID, string brabevexMac, string studioName, string showName, DateTime startTime, string scheduleName, bool repeat)
        {
            ID = scheduleID;
            BrabevexMac = brabevexMac;
            StudioName = studioName;
            ShowName = showName;
            StartTime = startTime;
            ScheduleName = scheduleName;
            Repeat = repeat;
        }
        
        /// <summary>
        /// Same fields as the previous constructor, but the ID stays null.
        /// </summary>
        public ScheduleDTO(string brabevexMac, string studioName, string showName, DateTime startTime, string scheduleName, bool repeat)
        {
            ID = null;
            BrabevexMac = brabevexMac;
            StudioName = studioName;
            ShowName = showName;
            StartTime = startTime;
            ScheduleName = scheduleName;
            Repeat = repeat;
        }
    }
}
