/*
 * Records one span of activity from its end time and length, working out the start from them.
 */
using System;

namespace ElriZa.Services.Contracts.Models
{
    public class ActiveTimeFragment
    {
        public DateTime StartTime;
        public DateTime EndTime;
        public TimeSpan Duration;

        /// <summary>
        /// For example, end 10:30 and duration 0:20 give start 10:10, and the result keeps the Kind
        /// of endTime.
        /// </summary>
        public ActiveTimeFragment(DateTime endTime, TimeSpan duration)
        {
            StartTime = endTime.Subtract(duration); // Working back from the endTime calculate the startTime
            EndTime = endTime;
            Duration = duration;
        }
    }
}
