/*
 * Holds a caller's call statistics: time of the last call, total calls and calls in the last seven
 * days.
 */
using System;

namespace Core.Model
{
    public class CallerStatsModel
    {
        public DateTime? LastCall { get; set; }
        public int TotalCalls { get; set; }
        public int Last7Days { get; set; }

        public CallerStatsModel()
        {
            // new DateTime() is DateTime.MinValue, so LastCall starts non-null.
            LastCall = new DateTime();
            TotalCalls = 0;
            TotalCalls = 0;
        }

        public CallerStatsModel(DateTime lastTime, int totalCalls, int last7Days)
        {
            LastCall = lastTime;
            TotalCalls = totalCalls;
            Last7Days = last7Days;
        }
    }
}
