/*
 * Input the activity window copies into its shared context: access token, time-recording staff id
 * and elapsed time.
 */
using ElriZa.Robin.PrismCommon;
using System;

namespace ElriZa.Robin.ActivityProperties
{
    public class ActivityPropertiesInput : WindowInputBase, IContext
	{
        public string AccessToken { get; set; }
        public string TimeRecordingStaffId { get; set; }
        public TimeSpan TimeElapsed { get; set; }
    }
}
