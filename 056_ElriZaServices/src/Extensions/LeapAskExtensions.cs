/*
 * Finds and repoints the field references inside a LeapAsk: its Condition, its DefaultTextAnswer
 * and each prompt parameter's MappingValue. Each value goes to LeapValueUtil with the same old
 * table id and file order.
 */
using ElriZa.Content.Models;
using System.Collections.Generic;

namespace ElriZa.Services.Extensions
{
    public static class LeapAskExtensions
    {
        /// <summary>
        /// Ids come back in the order Condition, DefaultTextAnswer, then prompt parameters; a null
        /// PromptParameters list adds nothing.
        /// </summary>
        public static List<string> GetFieldIds(this LeapAsk ask, string oldTableId, string oldFileOrder)
        {
            var fieldIds = new List<string>();
            LeapValueUtil.GetLeapValueFieldId(ask.Condition, oldTableId, oldFileOrder, fieldIds);
            LeapValueUtil.GetLeapValueFieldId(ask.DefaultTextAnswer, oldTableId, oldFileOrder, fieldIds);

            if (ask.PromptParameters != null)
            {
                foreach (var prompt in ask.PromptParameters)
                {
                    LeapValueUtil.GetLeapValueFieldId(prompt.MappingValue, oldTableId, oldFileOrder, fieldIds);
                }
            }

            return fieldIds;
        }

        /// <summary>
        /// Every FieldId that GetFieldIds returns for the same old table id and file order must be
        /// a key in jspathsDict, because LeapValueUtil.ReplaceMapping indexes the dictionary
        /// directly with it.
        /// </summary>
        public static void ReplaceMapping(this LeapAsk ask, string oldTableId, string oldFileOrder, string newTableId, string newFileOrder, Dictionary<string, string> jspathsDict)
        {
            LeapValueUtil.ReplaceMapping(ask.Condition, oldTableId, oldFileOrder, newTableId, newFileOrder, jspathsDict);
            LeapValueUtil.ReplaceMapping(ask.DefaultTextAnswer, oldTableId, oldFileOrder, newTableId, newFileOrder, jspathsDict);

            if (ask.PromptParameters != null)
            {
                foreach (var prompt in ask.PromptParameters)
                {
                    LeapValueUtil.ReplaceMapping(prompt.MappingValue, oldTableId, oldFileOrder, newTableId, newFileOrder, jspathsDict);
                    prompt.MappingValue = prompt.MappingValue;
                }
            }
        }
    }
}
