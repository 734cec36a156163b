/*
 * Carries the data to create a definable-table object in a matter, identified by session, matter
 * and class name, with the object's values as a JObject.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.WriteBack.DTOs
{
    public class NewDefinableTableRequest
    {
        [JsonProperty(PropertyName = "sessionId"), JsonRequired]
        public string SessionId { get; set; }

        [JsonProperty(PropertyName = "matterId"), JsonRequired]
        public string MatterId { get; set; }

        [JsonProperty(PropertyName = "definableTableClassName"), JsonRequired]
        public string DefinableTableClassName { get; set; }

        [JsonProperty(PropertyName = "value"), JsonRequired]
        public JObject Value { get; set; }

        /// <summary>
        /// When the key is omitted from the JSON, the initialiser leaves this true, so the save
        /// goes to the server unless the caller sends false.
        /// </summary>
        [JsonProperty(PropertyName = "saveToServer")]
        public bool SaveToServer { get; set; } = true;
    }
}
