/*
 * Holds the shared rules for LeapValue mappings: which values count as a reference into a given
 * table and file order, how such a reference is moved to another table, and how a mapping is
 * labelled for display. A value matches only when it is non-null, is mapped as MatterField, and
 * its TableId and FileOrder both equal the old ones.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Services.Logging;
using System.Collections.Generic;

namespace ElriZa.Services.Extensions
{
    public class LeapValueUtil
    {
        public static void GetLeapValueFieldId(LeapValue leapValue, string oldTableId, string oldFileOrder, List<string> fieldIds)
        {
            if (leapValue != null && leapValue.MappingType == MappingType.MatterField && leapValue.TableId == oldTableId && leapValue.FileOrder == oldFileOrder)
            {
                fieldIds.Add(leapValue.FieldId!);
            }
        }

        public static void ReplaceMapping(LeapValue leapValue, string oldTableId, string oldFileOrder, string newTableId, string newFileOrder, Dictionary<string, string> jspathsDict)
        {
            if (leapValue != null && leapValue.MappingType == MappingType.MatterField && leapValue.TableId == oldTableId && leapValue.FileOrder == oldFileOrder)
            {
                // Throws KeyNotFoundException if the FieldId is not a key in jspathsDict, and does
                // so before any property has been changed.
                var fieldName = jspathsDict[leapValue.FieldId!];
                leapValue.TableId = newTableId;
                leapValue.FileOrder = newFileOrder;
                leapValue.Mapping = fieldName;
                leapValue.DisplayName = fieldName;
            }
        }

        public static string GetMappingType(LeapValue mapping)
        {
            switch (mapping.MappingType)
            {
                case MappingType.MatterField: return "Matter Field";
                case MappingType.Dialog: return "Question";
                case MappingType.Calculated: return "Calculation";
                case MappingType.App: return "App Data";
            }

            // Any MappingType not listed above yields an empty string.
            return string.Empty;
        }

        public static string GetMappingName(LeapValue mapping)
        {
            return mapping.Mapping!;
        }
    }
}
