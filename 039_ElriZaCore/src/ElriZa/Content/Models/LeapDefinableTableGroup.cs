using System.Collections.Generic;
using Newtonsoft.Json;

namespace ElriZa.Content.Models
{
    /// <summary>
    /// A definable table of the matter with its fields, as the field-dependencies reply lists it beside the card groups.
    /// </summary>
    public class LeapDefinableTableGroup
    {
        [JsonProperty(PropertyName = "tableId")]
        public string TableId { get; set; }

        [JsonProperty(PropertyName = "tableName")]
        public string TableName { get; set; }

        [JsonProperty(PropertyName = "className")]
        public string ClassName { get; set; }

        [JsonProperty(PropertyName = "objectId")]
        public string ObjectId { get; set; }

        [JsonProperty(PropertyName = "description")]
        public string Description { get; set; }

        [JsonProperty(PropertyName = "displayOrder")]
        public int DisplayOrder { get; set; }

        [JsonProperty(PropertyName = "fields")]
        public List<LeapMatterField> Fields { get; set; } = new List<LeapMatterField>();
    }
}
