using BrataNia.Common.Utils;

namespace BrataNia.Client.Sync
{
    /// <summary>
    /// String helpers the sync client calls in extension form.
    /// </summary>
    public static class StringExtensions
    {
        public static string FormatWith(this string format, params object[] args)
        {
            return string.Format(format, args);
        }

        /// <summary>
        /// Deletes the file the string names, as FileHelper.TryDelete does.
        /// </summary>
        public static bool TryDelete(this string filename)
        {
            return FileHelper.TryDelete(filename);
        }
    }
}
