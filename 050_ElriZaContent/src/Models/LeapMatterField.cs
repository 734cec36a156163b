/*
 * Describes one matter field for JSON exchange through Newtonsoft.Json: its identifiers, data
 * type, format, current value and an enabled flag, each under a camel-case JSON name.
 */
#region

using Newtonsoft.Json;

#endregion

namespace ElriZa.Content.Models
{
    public class LeapMatterField
    {
        [JsonProperty(PropertyName = "id")]
        public string Id { get; set; }

        [JsonProperty(PropertyName = "name")]
        public string Name { get; set; }

        [JsonProperty(PropertyName = "propertyName")]
        public string PropertyName { get; set; }

        [JsonProperty(PropertyName = "dataType")]
        public string DataType { get; set; }

        [JsonProperty(PropertyName = "type")]
        public string Type { get; set; }

        [JsonProperty(PropertyName = "format")]
        public string Format { get; set; }

        [JsonProperty(PropertyName = "value")]
        public string Value { get; set; }

        [JsonProperty(PropertyName = "isEnabled")]
        public bool IsEnabled { get; set; }

        /// <summary>
        /// JsonIgnore keeps ClassName, TableName, TableId, BasedOnCard, Singleton and TableType out
        /// of JSON reading and writing, so these are set only in code.
        /// </summary>
        [JsonIgnore]
        [JsonProperty(PropertyName = "className")]
        public string ClassName { get; set; }

        [JsonIgnore]
        [JsonProperty(PropertyName = "tableName")]
        public string TableName { get; set; }

        [JsonIgnore]
        [JsonProperty(PropertyName = "tableId")]
        public string TableId { get; set; }

        [JsonIgnore]
        [JsonProperty(PropertyName = "basedOnCard")]
        public bool BasedOnCard { get; set; }

        [JsonIgnore]
        [JsonProperty(PropertyName = "singleton")]
        public bool Singleton { get; set; }

        [JsonIgnore] public string TableType { get; set; }

        /// <summary>
        /// Returns a new field with only the descriptive members copied; Value, IsEnabled and the
        /// JSON-ignored table members keep their defaults (null or false) in the copy.
        /// </summary>
        public LeapMatterField CopyShallow()
        {
            return new LeapMatterField
            {
                Id = Id,
                Name = Name,
                PropertyName = PropertyName,
                DataType = DataType,
                Type = Type,
                Format = Format
            };
        }
    }
}
