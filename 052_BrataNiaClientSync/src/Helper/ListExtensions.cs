/*
 * Lets a list be processed in consecutive chunks of at most nSize items, 1000 by default; for a
 * null or empty list the action is never called.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Helper
{
    public static class ListExtensions
    {
        public static void ForEachChunk<T>(this List<T> records, Action<List<T>> action, int nSize = 1000)
        {
            if (records == null || !records.Any())
            {
                return;
            }

            foreach (var recordChunk in SplitRecords(records, nSize))
            {
                action(recordChunk);
            }
        }

        private static IEnumerable<List<T>> SplitRecords<T>(List<T> records, int nSize)
        {
            for (var i = 0; i < records.Count; i += nSize)
            {
                // The last chunk takes the remainder: 2500 items with a size of 1000 give chunks
                // of 1000, 1000 and 500.
                yield return records.GetRange(i, Math.Min(nSize, records.Count - i));
            }
        }
    }
}
