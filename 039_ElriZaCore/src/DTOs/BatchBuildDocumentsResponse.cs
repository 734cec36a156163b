/*
 * Carries the built bytes, which Newtonsoft writes as one base64 string.
 */
using Newtonsoft.Json;

namespace ElriZa.Core.DTOs
{
    public class BatchBuildDocumentsResponse
    {
        [JsonProperty(PropertyName = "documentContent")]
        public byte[] DocumentContent { get; set; }
    }
}
