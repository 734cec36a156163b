/*
 * Carries several definable-table objects, each a JObject, to update in one matter within a
 * session.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.WriteBack.DTOs
{
    public class UpdateDefinableTableBatchRequest
    {
        [JsonProperty(PropertyName = "sessionId"), JsonRequired]
        public string SessionId { get; set; }

        [JsonProperty(PropertyName = "matterId"), JsonRequired]
        public string MatterId { get; set; }

        /// <summary>
        /// The JSON key is singular "value" while the property is the Values array.
        /// </summary>
        [JsonProperty(PropertyName = "value"), JsonRequired]
        public JObject[] Values { get; set; }

        /// <summary>
        /// Defaults to true when the key is omitted.
        /// </summary>
        [JsonProperty(PropertyName = "saveToServer")]
        public bool SaveToServer { get; set; } = true;
    }
}
