/*
 * Field reference given as a path string plus the id of the root object the path starts from.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class PathDefinition : IFieldRef
    {
        [JsonProperty(PropertyName = "path")]
        public string Path { get; set; }
        [JsonProperty(PropertyName = "rootObjectId")]
        public string RootObjectId { get; set; }
    }
}
