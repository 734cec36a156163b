/*
 * Save request body carrying only a document version id, serialized as documentVersionId.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class WordAppSaveDocumentRequest
    {
        [JsonProperty("documentVersionId")]
        public string DocumentVersionId { get; set; }
    }
}
