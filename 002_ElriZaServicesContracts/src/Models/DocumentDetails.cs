/*
 * Maps document ids and name from JSON, where the name binds to the capitalised key Name while the
 * other keys are lower camel case.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class DocumentDetails
    {
        [JsonProperty("documentId")]
        public string? DocumentId { get; set; }

        [JsonProperty("matterId")]
        public string? MatterId { get; set; }

        [JsonProperty("precedentId")]
        public string? PrecedentId { get; set; }

        /// <summary>
        /// When reading, Newtonsoft falls back to a case-insensitive match, so a lower case name
        /// key also binds here.
        /// </summary>
        [JsonProperty("Name")]
        public string? DocumentName { get; set; }

        //The extension of the document in LEAP docments "type"
        [JsonProperty("type")]
        public string? Ext { get; set; }
    }
}
