/*
 * Summarises a caller: a name, a location, their last phone call as a PhoneCallRecordDTO, and two
 * counters, TotalCalls and Last7Days.
 */
namespace XScreenCloud.DTO
{
    public class CallerDetailsDTO
    {
        public PhoneCallRecordDTO LastPhoneCall { get; set; }
        public int TotalCalls { get; set; }
        public int Last7Days { get; set; }
        public string Name { get; set; }
        public string Location { get; set; }

        /// <summary>
        /// Starts with an empty PhoneCallRecordDTO, zero counts and empty strings, so no property
        /// is null until a setter changes it.
        /// </summary>
        public CallerDetailsDTO()
        {
            LastPhoneCall = new PhoneCallRecordDTO();
            TotalCalls = 0;
            Last7Days = 0;
            Name = "";
            Location = "";
        }

        /// <summary>
        /// Stores lastCall as given, so LastPhoneCall can be null here.
        /// </summary>
        public CallerDetailsDTO(string name, string location, PhoneCallRecordDTO lastCall, int totalCalls, int last7Days)
        {
            Name = name;
            Location = location;
            LastPhoneCall = lastCall;
            TotalCalls = totalCalls;
            Last7Days = last7Days;
        }
    }
}
