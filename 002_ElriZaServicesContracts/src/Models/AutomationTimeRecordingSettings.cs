/*
 * Holds one flag, KeepRunning, which is false unless it is set.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class AutomationTimeRecordingSettings
    {
        public bool KeepRunning { get; set; }
    }
}
