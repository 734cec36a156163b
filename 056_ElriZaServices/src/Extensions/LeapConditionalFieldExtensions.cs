/*
 * Reads and repoints field references held only in a LeapConditionalField's Condition, handing
 * both jobs to LeapValueUtil.
 */
using ElriZa.Content.Models;
using System.Collections.Generic;

namespace ElriZa.Services.Extensions
{
    public static class LeapConditionalFieldExtensions
    {
        public static List<string> GetFieldIds(this LeapConditionalField cond, string oldTableId, string oldFileOrder)
        {
            // Yields zero or one id, because only the single Condition value is checked.
            var fieldIds = new List<string>();
            LeapValueUtil.GetLeapValueFieldId(cond.Condition, oldTableId, oldFileOrder, fieldIds);

            return fieldIds;
        }

        /// <summary>
        /// Changes Condition in place; a Condition that does not match is left untouched.
        /// </summary>
        public static void ReplaceMapping(this LeapConditionalField cond, string oldTableId, string oldFileOrder, string newTableId, string newFileOrder, Dictionary<string, string> jspathsDict)
        {
            LeapValueUtil.ReplaceMapping(cond.Condition, oldTableId, oldFileOrder, newTableId, newFileOrder, jspathsDict);
        }
    }
}
