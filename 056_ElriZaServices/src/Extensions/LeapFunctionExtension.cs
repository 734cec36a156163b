/*
 * Finds and repoints field references held in a LeapFunction's parameter default values and
 * nowhere else in the function. Both methods walk Parameters in order and hand each DefaultValue
 * to LeapValueUtil.
 */
using ElriZa.Content.Models;
using System.Collections.Generic;

namespace ElriZa.Services.Extensions
{
    public static class LeapFunctionExtension
    {
        public static List<string> GetFieldIds(this LeapFunction func, string oldTableId, string oldFileOrder)
        {
            var fieldIds = new List<string>();
            // A null Parameters list gives an empty result instead of throwing.
            if (func.Parameters != null)
            {
                foreach (var prompt in func.Parameters)
                {
                    LeapValueUtil.GetLeapValueFieldId(prompt.DefaultValue, oldTableId, oldFileOrder, fieldIds);
                }
            }

            return fieldIds;
        }

        public static void ReplaceMapping(this LeapFunction func, string oldTableId, string oldFileOrder, string newTableId, string newFileOrder, Dictionary<string, string> jspathsDict)
        {
            if (func.Parameters != null)
            {
                foreach (var prompt in func.Parameters)
                {
                    // The FieldId of each matching DefaultValue must be a key in jspathsDict.
                    LeapValueUtil.ReplaceMapping(prompt.DefaultValue, oldTableId, oldFileOrder, newTableId, newFileOrder, jspathsDict);
                }
            }
        }
    }
}
