/*
 * Event payload that converts schedule DTOs into ScheduleModel objects in a new list, casting each
 * ID to Int32 and turning each start time into local time.
 */
using System;
using System.Collections.Generic;
using XScreenCloud.DTO;

namespace Core.Model
{
    public class ScheduleEntryDTOArgs : System.EventArgs
    {
        public List<ScheduleModel> ScheduleEntries;

        public ScheduleEntryDTOArgs(ScheduleDTO scheduleEntry)
        {
            ScheduleEntries = new List<ScheduleModel>();
            // ToLocalTime treats an unspecified-kind time as UTC and leaves a local-kind time
            // unchanged.
            ScheduleEntries.Add(new ScheduleModel((Int32)scheduleEntry.ID, scheduleEntry.StartTime.ToLocalTime(), scheduleEntry.ScheduleName, scheduleEntry.Repeat));
        } 

        public ScheduleEntryDTOArgs(List<ScheduleDTO> scheduleDTOEntries)
        {
            ScheduleEntries = new List<ScheduleModel>();
            foreach (ScheduleDTO dto in scheduleDTOEntries)
                ScheduleEntries.Add(new ScheduleModel((Int32)dto.ID, dto.StartTime.ToLocalTime(), dto.ScheduleName, dto.Repeat));
        }
    }
}
