using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BrataNia.Client.Sync.LeapMessages
{
    /// <summary>
    /// notice that properties are written in small caps to match the json spec.  
    /// i.e. if you are sending a command to GET user matters, C+C expects the follow:
    /// namespace = matterlist;
    /// action= GET;
    /// </summary>
    public abstract class BaseMessage
    {
        /// <summary>
        /// Serialised by name through StringEnumConverter, so renaming an enum member changes the
        /// wire value.
        /// </summary>
        [JsonProperty("action")]
        [JsonConverter(typeof (StringEnumConverter))]
        public Action Action { get; set; }

        /// <summary>
        /// Read-only and constant: every message derived from this class is sent with namespace
        /// "clientComponent".
        /// </summary>
        [JsonProperty("namespace")]
        public string Namespace
        {
            get { return "clientComponent"; }
        }
    }
}
