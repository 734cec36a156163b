/*
 * Collects the field ids that each conditional field's Condition takes from the given table id and
 * file order, in list order and keeping duplicates.
 */
using ElriZa.Content.Models;
using System.Collections.Generic;

namespace ElriZa.Services.Extensions
{
    public static class LeapConditionalFieldListExtensions
    {
        public static List<string> GetFieldIds(this IList<LeapConditionalField> conditionals, string oldTableId, string oldFileOrder)
        {
            var fieldIds = new List<string>();

            foreach (var ask in conditionals)
            {
                fieldIds.AddRange(ask.GetFieldIds(oldTableId, oldFileOrder));
            }

            return fieldIds;
        }
    }
}
