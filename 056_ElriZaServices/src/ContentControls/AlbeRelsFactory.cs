using System;
using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.Models;

namespace ElriZa.Services.ContentControls
{
    /// <summary>
    /// New field entries (with fresh ids) for the fields a user inserts.
    /// </summary>
    public static class AlbeRelsFactory
    {
        public static AlbeRel CreateAlbeRel(MatterFieldInfo fieldInfo, ContentControlType contentControlType)
        {
            return new AlbeRel
            {
                Id = Guid.NewGuid().ToString(),
                Mapping = fieldInfo.JsPath,
                TableId = fieldInfo.TableId,
                FieldId = fieldInfo.FieldId,
                FileOrder = fieldInfo.FileOrder,
                FieldName = fieldInfo.Name ?? fieldInfo.FieldDocName,
                Type = fieldInfo.DataType,
                Op = fieldInfo.Op,
                IsRichText = contentControlType == ContentControlType.RichText,
                RawValue = fieldInfo.Value ?? string.Empty,
                Value = fieldInfo.Value ?? string.Empty
            };
        }

        /// <summary>
        /// The named properties become the table's columns: an empty row holding each one and no
        /// format ("null") for each.
        /// </summary>
        public static LeapTableField CreateLeapTableField(TableFieldInfo tableFieldInfo, params string[] propertyNames)
        {
            var columns = (propertyNames ?? new string[0]).Distinct().ToList();
            var tableField = new LeapTableField
            {
                Id = Guid.NewGuid().ToString(),
                Mapping = tableFieldInfo.Mapping,
                MappingType = tableFieldInfo.MappingType,
                TableId = tableFieldInfo.TableId,
                FieldFormatList = columns.ToDictionary(p => p, p => "null")
            };
            tableField.EmptyValue.Add(new ItemFieldsCollection { FieldList = columns.ToDictionary(p => p, p => string.Empty) });
            return tableField;
        }
    }
}
