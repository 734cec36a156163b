/*
 * Shared constants: a UTC timestamp format string, a SOFTWARE key path with three names used under
 * it, and a 600-second interval.
 */
namespace BrataNia.Client.Sync
{
    internal class Constants
    {
        public const string DateTimeFormatString = "yyyy-MM-ddTHH:mm:ssZ";

        public const string LeapSubKey = @"SOFTWARE\Leap Legal Software\";
        public const string ElvoBexApp = "ElvoBexApp";
        public const string ElvoBexData = "ElvoBexData";
        public const string GalneliaAppPath = "GalneliaAppPath";
        public const int TEN_MINUTE_IN_SECONDS = 600;
    }
}
