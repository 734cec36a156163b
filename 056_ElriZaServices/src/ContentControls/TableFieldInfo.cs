/*
 * Describes one column field of a repeating table row. The parameterless constructor keeps the
 * defaults: an empty JSON array as the value, with "au" and "aud" as region and currency. The
 * other constructor always sets a Field mapping type with RepeatTableRow true. It uses the
 * relation's JsPath for both the mapping and the "RepeatingSection - " title, and takes value,
 * region and currency from the document info.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.Models;

namespace ElriZa.Services.ContentControls
{
    public class TableFieldInfo
    {
        public MappingType MappingType { get; set; }
        public string Mapping { get; set; }
        public string TableId { get; set; }
        public string PropertyName { get; set; }
        public string Value { get; set; } = "[]";
        public string Region { get; set; } = "au";
        public string CurrencyCode { get; set; } = "aud";
        public bool RepeatTableRow { get; set; }
        public string Title { get; set; }
        public bool IsCheckbox { get; set; }


        public TableFieldInfo()
        {
        }

        public TableFieldInfo(ITalveRexumentInfo documentInfo, string tableId, LocalAlbeRel albeRel, string columnName, bool isCheckbox)
        {
            string title = "RepeatingSection - " + albeRel.JsPath;
            Title = title;
            IsCheckbox = isCheckbox;
            Mapping = albeRel.JsPath;
            PropertyName = columnName;
            MappingType = MappingType.Field;
            RepeatTableRow = true;
            Value = albeRel.GetValueFromMatter(documentInfo);
            TableId = tableId;
            Region = documentInfo.Region;
            CurrencyCode = documentInfo.CurrencyCode;
        }
    }
}
