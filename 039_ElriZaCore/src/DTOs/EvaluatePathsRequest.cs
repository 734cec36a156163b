/*
 * Batch form of EvaluatePathRequest, with the same camelCase JSON fields except that paths is a
 * list. Required on Paths rejects only a missing or null list. An empty list still passes
 * validation.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    public class EvaluatePathsRequest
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
        [JsonProperty(PropertyName = "paths")]
        public List<string> Paths { get; set; }

        [JsonProperty(PropertyName = "parameters")]
        public JObject Parameters { get; set; }
    }
}
