using Newtonsoft.Json;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// The part of the stored apps-schema.json that the client reads: the desktop version the schema
    /// was fetched for.
    /// </summary>
    public class AppSchema
    {
        [JsonProperty("desktopVersion")]
        public string DesktopVersion { get; set; }
    }
}
