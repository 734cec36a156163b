/*
 * Groups the items of one batch under the JSON key BuildDocumentRequests; ReturnConcatenatedPdfs
 * has no JsonProperty, so it keeps its C# name and is false unless sent.
 */
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Formatting = Newtonsoft.Json.Formatting;
using System.Xml.Serialization;

namespace ElriZa.Core.DTOs
{
    public class BatchBuildDocumentsRequest
    {
        [JsonProperty(PropertyName = "BuildDocumentRequests")]
        public BatchBuildDocumentItem[] BuildDocumentRequests { get; set; }

        public bool ReturnConcatenatedPdfs { get; set; } = false;
    }
}
