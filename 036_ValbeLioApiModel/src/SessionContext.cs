/*
 * Execution context for calls made within an existing session, identified by its session id. It
 * also carries a trace flag, a default file id, a person instance number and two document
 * identifiers.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class SessionContext : IContext
    {
        [JsonProperty(PropertyName = "sessionId")]
        public string SessionId { get; set; }

        [JsonProperty(PropertyName = "trace")]
        public bool Trace { get; set; }

        [JsonProperty(PropertyName = "defaultFileId")]
        public string DefaultFileId { get; set; }

        [JsonProperty(PropertyName = "personInstance")]
        public int PersonInstance { get; set; }

        /// <summary>
        /// Sent under the key documentGUID and kept separate from DocumentId, which is sent under
        /// documentId.
        /// </summary>
        [JsonProperty(PropertyName = "documentGUID")]
        public string DocumentGUID { get; set; }

        [JsonProperty(PropertyName = "documentId")]
        public string DocumentId { get; set; }
    }
}
