/*
 * Gathers the field ids that point at a given table id and file order from each LeapAsk in a list,
 * in list order and keeping duplicates.
 */
using ElriZa.Content.Models;
using System.Collections.Generic;

namespace ElriZa.Services.Extensions
{
    public static class LeapAskListExtensions
    {
        public static List<string> GetFieldIds(this IList<LeapAsk> asks, string oldTableId, string oldFileOrder)
        {
            var fieldIds = new List<string>();

            foreach (var ask in asks)
            {
                fieldIds.AddRange(ask.GetFieldIds(oldTableId, oldFileOrder));
            }

            return fieldIds;
        }

    }
}
