/*
 * State shared by the activity window and its view model, filled from the input by the mapper.
 */
using System;

namespace ElriZa.Robin.ActivityProperties
{
    public class Context : IContext
    {
        public string WindowTitle { get; set; }
        public string AccessToken { get; set; }
        public string TimeRecordingStaffId { get; set; }
        public TimeSpan TimeElapsed { get; set; }
    }
}
