/*
 * Contract through which the activity view model reads its title, token, staff id and elapsed
 * time.
 */
using System;

namespace ElriZa.Robin.ActivityProperties
{
    public interface IContext
    {
        string WindowTitle { get; set; }
        string AccessToken { get; set; }
        string TimeRecordingStaffId { get; set; }
        TimeSpan TimeElapsed { get; set; }
    }
}
