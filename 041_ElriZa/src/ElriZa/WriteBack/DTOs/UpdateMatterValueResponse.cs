/*
 * Returns the root object id of a value write, plus a flag that stays out of JSON.
 */
using Newtonsoft.Json;

namespace ElriZa.WriteBack.DTOs
{
    public class UpdateMatterValueResponse
    {
        [JsonProperty(PropertyName = "rootObjectId")]
        public string RootObjectId { get; set; }

        /// <summary>
        /// JsonIgnore outweighs JsonProperty, so Newtonsoft never reads or writes this flag and a
        /// deserialized instance keeps its default true.
        /// </summary>
        [JsonIgnore]
        [JsonProperty(PropertyName = "expectedObjectExists")]
        public bool ExpectedObjectExists { get; set; } = true;
    }
}
