using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    /// <summary>
    /// Defines the JSON required to create a new document
    /// </summary>
    public class CreateDocumentRequest
    {
        /// <summary>
        /// Gets or sets the Precedent Id.
        /// </summary>
        [JsonProperty(PropertyName = "precedentId")]
        public string? PrecedentId { get; set; }

        /// <summary>
        /// Gets or sets the Prompt Id.
        /// </summary>
        [JsonProperty(PropertyName = "promptId")]
        public string? PromptId { get; set; }

        /// <summary>
        /// Gets or sets the Document body.
        /// </summary>
        [JsonProperty(PropertyName = "body")]
        public string? Body { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to Close existing.
        /// </summary>
        [JsonProperty(PropertyName = "closeExisting")]
        public bool? CloseExisting { get; set; }

        /// <summary>
        /// Gets or sets the Post request additionalData.
        /// </summary>
        [JsonProperty(PropertyName = "additionalAddinData")]
        public string? RenmeNiaAddInData { get; set; }
    }
}
