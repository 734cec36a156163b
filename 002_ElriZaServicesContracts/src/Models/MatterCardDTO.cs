/*
 * Maps one matter card from JSON, where system keys begin with a double underscore and
 * cardPersonList, default and reference do not.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class MatterCardDTO
    {
        [JsonProperty(PropertyName = "__classes")]
        public List<string>? Classes { get; set; }

        [JsonProperty(PropertyName = "__className")]
        public string? ClassName { get; set; }

        /// <summary>
        /// Description and Reference are typed as object, so Newtonsoft stores either a primitive
        /// or a JToken, and callers must check which one arrived.
        /// </summary>
        [JsonProperty(PropertyName = "__description")]
        public object? Description { get; set; }

        /// <summary>
        /// DisplayOrder and FileOrder are non-nullable ints, so they read as 0 when the key is
        /// missing.
        /// </summary>
        [JsonProperty(PropertyName = "__displayOrder")]
        public int DisplayOrder { get; set; }

        [JsonProperty(PropertyName = "__fileOrder")]
        public int FileOrder { get; set; }

        [JsonProperty(PropertyName = "__firmId")]
        public string? FirmId { get; set; }

        [JsonProperty(PropertyName = "__id")]
        public string? Id { get; set; }

        [JsonProperty(PropertyName = "__inherited")]
        public string? Inherited { get; set; }

        [JsonProperty(PropertyName = "__matterCardId")]
        public string? MatterCardId { get; set; }

        [JsonProperty(PropertyName = "__matterId")]
        public string? MatterId { get; set; }

        [JsonProperty(PropertyName = "__relatedTables")]
        public List<string>? RelatedTables { get; set; }

        [JsonProperty(PropertyName = "__tableId")]
        public string? TableId { get; set; }

        /// <summary>
        /// This is a list of object, so each person entry stays untyped for callers to inspect.
        /// </summary>
        [JsonProperty(PropertyName = "cardPersonList")]
        public List<object>? CardPersonList { get; set; }

        /// <summary>
        /// The JSON key default is a C# keyword, so it is mapped onto IsDefault, which is false
        /// when the key is absent.
        /// </summary>
        [JsonProperty(PropertyName = "default")]
        public bool IsDefault { get; set; }

        [JsonProperty(PropertyName = "reference")]
        public object? Reference { get; set; }
    }
}
