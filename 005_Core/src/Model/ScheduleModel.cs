/*
 * Represents one schedule entry and converts it to and from the cloud ScheduleDTO. A null ID marks
 * a schedule not yet known to the cloud. The ID-less constructors leave ID null, and DTO then
 * builds an ID-less DTO. A schedule loaded from a DTO carries that DTO's ID.
 */
using System;
using XScreenCloud.DTO;

namespace Core.Model
{
    public class ScheduleModel
    {
        public int? ID { get; set; }
        public DateTime StartTime { get; set; }
        public string ScheduleName { get; set; }
        public bool Repeat { get; set; }

        public ScheduleModel()
        {
            ID = null;
            StartTime = default(DateTime);
            ScheduleName = "";
            Repeat = false;
        }

        public ScheduleModel(DateTime startTime, string scheduleName, bool repeat)
        {
            ID = null;
            StartTime = startTime;
            ScheduleName = scheduleName;
            Repeat = repeat;
        }

        public ScheduleModel(int ID, DateTime startTime, string scheduleName, bool repeat)
        {
            this.ID = ID;
            StartTime = startTime;
            ScheduleName = scheduleName;
            Repeat = repeat;
        }

        public ScheduleModel(ScheduleDTO dto)
        {
            // Value throws InvalidOperationException when the DTO has no ID, so this constructor
            // accepts only schedules that already hold one.
            ID = dto.ID.Value;
            StartTime = dto.StartTime;
            ScheduleName = dto.ScheduleName;
            Repeat = dto.Repeat;
        }

        /// <summary>
        /// The schedule as the cloud takes it, for the unit, studio and show it belongs to.
        /// </summary>
        public ScheduleDTO DTO(string brabevexMac, string studioName, string showName)
        {
            if (ID == null)
                return new ScheduleDTO(brabevexMac, studioName, showName, StartTime, ScheduleName, Repeat);
            return new ScheduleDTO(ID.Value, brabevexMac, studioName, showName, StartTime, ScheduleName, Repeat);
        }
    }
}
