/*
 * Collects the field ids that each function's parameter defaults take from the given table id and
 * file order, in list order and keeping duplicates.
 */
using ElriZa.Content.Models;
using System.Collections.Generic;

namespace ElriZa.Services.Extensions
{
    public static class LeapFunctionListExtensions
    {
        public static List<string> GetFieldIds(this IList<LeapFunction> functions, string oldTableId, string oldFileOrder)
        {
            var fieldIds = new List<string>();

            foreach (var function in functions)
            {
                fieldIds.AddRange(function.GetFieldIds(oldTableId, oldFileOrder));
            }

            return fieldIds;
        }
    }
}
