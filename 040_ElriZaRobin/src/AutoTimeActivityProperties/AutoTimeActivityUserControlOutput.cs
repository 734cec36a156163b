using System;

namespace ElriZa.Robin.AutoTimeActivityProperties
{
    /// <summary>
    /// This class contains output information about timer after closing the user control
    /// </summary>
    public class AutoTimeActivityUserControlOutput
    {
        /// <summary>
        /// Mirrors the input's timer fields, plus whether the edited elapsed time was confirmed.
        /// </summary>
        public string TimeRecordingStaffId { get; set; }
        public TimeSpan TimeElapsed { get; set; }
        public TimeSpan OriginalElapsedTimeWhenPaused { get; set; }
        public bool IsTimerRunning { get; set; }
        public bool ElapsedTimeConfimed { get; set; }
    }
}
