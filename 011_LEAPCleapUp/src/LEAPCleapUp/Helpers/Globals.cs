/*
 * Holds the target directory and expiry choice as process-wide static state that SetGlobals fills
 * before cleanup runs.
 */
using System.IO;

namespace LEAPCleapUp.Helpers
{
    public static class Globals
    {

        public static DirectoryInfo DirectoryInfo { get; set; }
        public static ExpiryDate FileExpiryDate { get; set; }

        public enum ExpiryDate
        {
            oneweek,
            twoweeks,
            onemonth,
            sixmonths,
            never
        }
    }
}
