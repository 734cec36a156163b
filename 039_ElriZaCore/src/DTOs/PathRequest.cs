/*
 * Wraps a single path string, serialized as the JSON property path.
 */
using Newtonsoft.Json;

namespace ElriZa.Core.DTOs
{
    public class PathRequest
    {
        [JsonProperty(PropertyName = "path")]
        public string Path { get; set; }
    }
}
