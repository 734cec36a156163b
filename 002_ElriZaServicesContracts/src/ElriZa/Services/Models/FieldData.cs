/*
 * Describes one field of a table: its ids and names, data type and format, archive, hidden,
 * internal and multiple flags, JsCalc text, table column count and alias list.
 * GetTableContentResponse carries these as its Fields array.
 */
using System;

namespace ElriZa.Services.Models
{
    public class FieldData
    {
        public AliasData[] Aliases { get; set; }

        public string Comments { get; set; }

        public string DataType { get; set; }

        public string DocName { get; set; }

        public string FieldId { get; set; }

        public string Format { get; set; }

        public bool IsArchived { get; set; }

        public bool IsHidden { get; set; }

        public bool IsInternal { get; set; }

        public bool IsMultiple { get; set; }

        public string JsCalc { get; set; }

        public string JsName { get; set; }

        public string Name { get; set; }

        public int TableColumns { get; set; }

        public string TableId { get; set; }

        public string Type { get; set; }
    }
}
