using System.Configuration;

namespace BrataNia.Client.Sync.Configuration
{
    /// <summary>
    /// The clientSync section's brataNiaServer element: the url of the client component server.
    /// </summary>
    public class BrataNiaServer : ConfigurationElement
    {
        [ConfigurationProperty("url")]
        public string Url
        {
            get { return (string)this["url"]; }
            set { this["url"] = value; }
        }

        public override bool IsReadOnly()
        {
            return false;
        }
    }
}
