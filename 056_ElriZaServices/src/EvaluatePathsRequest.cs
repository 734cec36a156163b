/*
 * Typed EvaluatePaths payload mapping JSON "paths" and "parameters"; Parameters starts as an empty
 * JObject when absent.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services
{
    public class EvaluatePathsRequest
    {
        [JsonProperty(PropertyName = "paths")]
        public string[] Paths { get; set; }

        [JsonProperty(PropertyName = "parameters")]
        public JObject Parameters { get; set; } = new JObject();
    }
}
