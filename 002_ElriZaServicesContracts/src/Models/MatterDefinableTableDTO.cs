/*
 * Maps a definable table record with the same JSON keys as DefinableTableDto, minus contentAppId
 * and matterDescriptions.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class MatterDefinableTableDTO
    {
        [JsonProperty("__name")]
        public string? Name { get; set; }

        [JsonProperty("__className")]
        public string? ClassName { get; set; }

        [JsonProperty("__description")]
        public string? Description { get; set; }

        /// <summary>
        /// DisplayOrder and FileOrder read as 0 when their keys are absent, so a real 0 can't be
        /// told apart from a missing value.
        /// </summary>
        [JsonProperty("__displayOrder")]
        public int DisplayOrder { get; set; }

        [JsonProperty("__fileOrder")]
        public int FileOrder { get; set; }

        [JsonProperty("__firmId")]
        public string? FirmId { get; set; }

        [JsonProperty("__id")]
        public string? Id { get; set; }

        [JsonProperty("__matterId")]
        public string? MatterId { get; set; }

        [JsonProperty("__relatedTables")]
        public List<string>? RelatedTables { get; set; }

        [JsonProperty("__tableId")]
        public string? TableId { get; set; }

        /// <summary>
        /// recordId has no double underscore and is kept separate from __id.
        /// </summary>
        [JsonProperty("recordId")]
        public string? RecordId { get; set; }
    }
}
