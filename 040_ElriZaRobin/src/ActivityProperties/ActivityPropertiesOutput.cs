/*
 * Result the view model builds on OK: the chosen staff id and the elapsed time.
 */
using System;

namespace ElriZa.Robin.ActivityProperties
{
	public class ActivityPropertiesOutput
	{
		public string TimeRecordingStaffId { get; set; }
		public TimeSpan TimeElapsed { get; set; }
	}
}
