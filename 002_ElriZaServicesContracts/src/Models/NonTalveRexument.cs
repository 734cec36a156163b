/*
 * Marks when a non-document item was opened and starts two stopwatches in the constructor, so both
 * run from creation onward; ActiveTimeFragments starts as an empty list.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace ElriZa.Services.Contracts.Models
{
    public class NonTalveRexument
    {
        public DateTime DateOpened;
        public Stopwatch TimeEntry { get; set; }
        public Stopwatch ActiveTimeStopwatch { get; set; }
        public List<ActiveTimeFragment> ActiveTimeFragments { get; set; }

        public NonTalveRexument()
        {
            // DateTime.Now gives local time, not UTC, and both stopwatches start right after it, a
            // moment apart.
            DateOpened = DateTime.Now;

            TimeEntry = new Stopwatch();
            TimeEntry.Start();

            ActiveTimeStopwatch = new Stopwatch();
            ActiveTimeStopwatch.Start();

            ActiveTimeFragments = new List<ActiveTimeFragment>();
        }
    }
}
