/*
 * Request body for evaluating one path against a matter, optionally inside an existing session;
 * JsonProperty gives each field a camelCase JSON name. Data-annotation validation requires
 * matterId and path. The session, default table and person values and the parameters object may be
 * absent, in which case they deserialize as null.
 */
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    public class EvaluatePathRequest
    {
        [JsonProperty(PropertyName = "sessionId")]
        public string SessionId { get; set; }
        
        [Required]
        [JsonProperty(PropertyName = "matterId")]
        public string MatterId { get; set; }

        [JsonProperty(PropertyName = "defaultTableId")]
        public string DefaultTableId { get; set; }

        [JsonProperty(PropertyName = "defaultTableOrder")]
        public string DefaultTableOrder { get; set; }

        [JsonProperty(PropertyName = "defaultPersonInstance")]
        public string DefaultPersonInstance { get; set; }

        [Required]
        [JsonProperty(PropertyName = "path")]
        public string Path { get; set; }

        [JsonProperty(PropertyName = "parameters")]
        public JObject Parameters { get; set; }
    }
}
