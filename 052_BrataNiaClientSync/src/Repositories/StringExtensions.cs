using System;
using System.Linq;

namespace BrataNia.Client.Sync.Repositories
{
    internal static class StringExtensions
    {
        /// <summary>
        /// Treats the text as a comma-separated list. Parts are trimmed at the start, blank parts
        /// are dropped, and the first part exactly equal to oldVal (case-sensitive) is replaced.
        /// The result is rejoined with ", ". For example, "Smith,Jones, ,Brown" with "Jones"→"Lee"
        /// gives "Smith, Lee, Brown".
        /// </summary>
        public static string ReplaceFirstOccurrenceWith(this string original, string oldVal,string newVal )
        {

            var parts = original.Split(',').Select(s => s.TrimStart()).ToArray().Where(s=>!string.IsNullOrWhiteSpace(s)).ToArray();
            for (int i = 0; i < parts.Length; i++)
            {
                if (parts[i] == oldVal)
                {
                    parts[i] = newVal;
                    break;
                }
            }

            // When every part is blank, for example for an empty description, the result is an
            // empty string.
            return string.Join(", ", parts.Select(s => s.TrimStart()));
        }
    }
}
