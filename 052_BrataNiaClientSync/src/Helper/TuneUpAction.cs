/*
 * Tune-up actions, where Undefined is the zero value, so an unset field reads as Undefined.
 */
namespace BrataNia.Client.Sync.Helper
{
    public enum TuneUpAction
    {
        Undefined,
        TimesheetDataCheckAction
    }
}
