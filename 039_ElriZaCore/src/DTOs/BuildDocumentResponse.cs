using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    /// <summary>
    /// Result of a document build; which of the content and identifier fields are filled depends on
    /// the save options chosen in the request.
    /// </summary>
    public class BuildDocumentResponse
    {
        /// <summary>
        /// Gets or sets the document content.
        /// If the JSON property "saveToUploadUrl" isn't used then doc builder returns the content inside base64 format.
        /// </summary>
        /// <value>
        /// The document content.
        /// </value>
        [JsonProperty(PropertyName = "documentContent")]
        public byte[] DocumentContent {get; set;}

        /// <summary>
        /// Gets or sets the file identifier of the document uploaded to super diary location.
        /// </summary>
        /// <value>
        /// The super diary document identifier.
        /// </value>
        [JsonProperty(PropertyName = "superDiaryDocumentId")]
        public string SuperDiaryDocumentId {get; set;}
        
        /// <summary>
        /// Gets or sets the file identifier of the document uploaded to matters location.
        /// </summary>
        /// <value>
        /// The document identifier.
        /// </value>
        [JsonProperty(PropertyName = "documentId")]
        public string DocumentId {get; set;}
    }
}
