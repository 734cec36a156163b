/*
 * Maps one definable table record from JSON, where most keys carry a double underscore prefix
 * while recordId, contentAppId and matterDescriptions do not.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class DefinableTableDto
    {
        /// <summary>
        /// recordId and __id are separate JSON keys bound to separate properties, so they can hold
        /// different values.
        /// </summary>
        [JsonProperty("recordId")]
        public string? RecordId { get; set; }

        [JsonProperty("__id")]
        public string? Id { get; set; }

        [JsonProperty("__tableId")]
        public string? TableId { get; set; }

        [JsonProperty("__firmId")]
        public string? FirmId { get; set; }

        [JsonProperty("__matterId")]
        public string? MatterId { get; set; }

        [JsonProperty("__description")]
        public string? Description { get; set; }

        /// <summary>
        /// DisplayOrder and FileOrder are non-nullable ints, so a missing key leaves 0.
        /// </summary>
        [JsonProperty("__displayOrder")]
        public int DisplayOrder { get; set; }

        [JsonProperty("__name")]
        public string? Name { get; set; }

        [JsonProperty("__fileOrder")]
        public int FileOrder { get; set; }

        [JsonProperty("__className")]
        public string? ClassName { get; set; }

        [JsonProperty("__relatedTables")]
        public List<string>? RelatedTables { get; set; }

        [JsonProperty("contentAppId")]
        public string? ContentAppId { get; set; }

        /// <summary>
        /// This nested object is read into MatterDescriptionDto through its firstDescription and
        /// secondDescription keys.
        /// </summary>
        [JsonProperty("matterDescriptions")]
        public MatterDescriptionDto? MatterDescriptions { get; set; }
    }
}
