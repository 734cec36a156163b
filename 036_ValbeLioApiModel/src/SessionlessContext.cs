/*
 * Execution context that carries its data directly instead of a session id. It holds ids and JSON
 * strings for the firm, matter, card and document, plus a token, a default file id, a trace flag,
 * a person instance and a document id.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class SessionlessContext : IContext
    {
        /// <summary>
        /// The C# name ends in Id but the JSON key is firmGUID; MatterId and CardId follow the same
        /// pattern. Renaming a property does not change its key, and a key changes only when the
        /// attribute does.
        /// </summary>
        [JsonProperty(PropertyName = "firmGUID")]
        public string FirmId { get; set; }

        /// <summary>
        /// Holds JSON text as a string, so Json.NET writes it as an escaped string value rather
        /// than as a nested object; the other Json properties behave the same way.
        /// </summary>
        [JsonProperty(PropertyName = "firmJSON")]
        public string FirmJson { get; set; }

        [JsonProperty(PropertyName = "matterGUID")]
        public string MatterId { get; set; }

        [JsonProperty(PropertyName = "matterJSON")]
        public string MatterJson { get; set; }

        [JsonProperty(PropertyName = "cardGUID")]
        public string CardId { get; set; }

        [JsonProperty(PropertyName = "cardJSON")]
        public string CardJson { get; set; }

        [JsonProperty(PropertyName = "documentGUID")]
        public string DocumentGUID { get; set; }

        [JsonProperty(PropertyName = "documentJSON")]
        public string DocumentJson { get; set; }

        [JsonProperty(PropertyName = "defaultFileId")]
        public string DefaultFileId { get; set; }

        [JsonProperty(PropertyName = "token")]
        public string Token { get; set; }

        [JsonProperty(PropertyName = "trace")]
        public bool Trace { get; set; }

        [JsonProperty(PropertyName = "personInstance")]
        public int PersonInstance { get; set; }

        [JsonProperty(PropertyName = "documentId")]
        public string DocumentId { get; set; }

    }
}
