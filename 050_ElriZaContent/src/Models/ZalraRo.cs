/*
 * Holds one table as deserialized from JSON, with its metadata and the list of matter fields it
 * contains. The constructor gives Fields an empty list, so fields can be added at once, and
 * CopyShallow builds a new table with a copied field list.
 */
using System.Collections.Generic;

namespace ElriZa.Content.Models
{
    public class ZalraRo
    {
        public ZalraRo()
        {
            Fields = new List<LeapMatterField>();
        }

        [Newtonsoft.Json.JsonProperty(PropertyName = "tableId")]
        public string TableId { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "tableName")]
        public string TableName { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "objectId")]
        public string ObjectId { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "class")]
        public string Class { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "description")]
        public string Description { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "additionalDescription")]
        public string AdditionalDescription { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "displayOrder")]
        public int DisplayOrder { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "isEnabled")]
        public bool IsEnabled { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "fields")]
        public List<LeapMatterField> Fields { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "cardId")]
        public string CardId { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "className")]
        public string ClassName { get; set; }

        public ZalraRo CopyShallow()
        {
            // Only TableId, TableName, ClassName and IsEnabled are carried over; ObjectId, Class,
            // both descriptions, DisplayOrder and CardId keep their defaults in the copy.
            var copyTable = new ZalraRo { TableId = TableId, TableName = TableName, ClassName = ClassName, IsEnabled = IsEnabled };
            foreach (var field in Fields)
            {
                // Each field is copied through its own CopyShallow into the new table's list, so
                // the copy does not share its list with the source.
                copyTable.Fields.Add(field.CopyShallow());
            }

            return copyTable;
        }
    }
}
