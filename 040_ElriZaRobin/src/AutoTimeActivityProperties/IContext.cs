/*
 * Timer state for the auto-time activity window, including the elapsed time, the value kept at
 * pause and ribbon action flags.
 */
using System;

namespace ElriZa.Robin.AutoTimeActivityProperties
{
	public interface IContext
	{
		string AccessToken { get; set; }
		string TimeRecordingStaffId { get; set; }
		bool IsTimerRunning { get; set; }
		TimeSpan TimeElapsed { get; set; }
		TimeSpan OriginalElapsedTimeWhenPaused { get; set; }
		string RibbonAction { get; set; }
		bool IsInitiallyPausedFromRibbon { get; set; }
	}
}
