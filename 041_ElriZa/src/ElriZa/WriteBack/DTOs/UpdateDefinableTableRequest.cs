/*
 * Carries one definable-table object, by its id, and its new values for a matter within a session.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.WriteBack.DTOs
{
    public class UpdateDefinableTableRequest
    {
        [JsonProperty(PropertyName = "sessionId"), JsonRequired]
        public string SessionId { get; set; }

        [JsonProperty(PropertyName = "matterId"), JsonRequired]
        public string MatterId { get; set; }

        [JsonProperty(PropertyName = "objectId"), JsonRequired]
        public string ObjectId { get; set; }

        [JsonProperty(PropertyName = "value"), JsonRequired]
        public JObject Value { get; set; }

        /// <summary>
        /// Defaults to true when omitted from the JSON, so the update goes to the server unless the
        /// caller sends false.
        /// </summary>
        [JsonProperty(PropertyName = "saveToServer")]
        public bool SaveToServer { get; set; } = true;
    }
}
