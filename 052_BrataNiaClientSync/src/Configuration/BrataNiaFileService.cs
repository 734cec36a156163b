/*
 * Configuration element with a single url attribute. IsReadOnly returns false, so the Url setter
 * works even after the configuration has been loaded.
 */
using System.Configuration;

namespace BrataNia.Client.Sync.Configuration
{
    public class BrataNiaFileService : ConfigurationElement
    {
        [ConfigurationProperty("url")]
        public string Url
        {
            get
            {
                return (string)this["url"];
            }
            set
            {
                this["url"] = value;
            }
        }

        public override bool IsReadOnly()
        {
            return false;
        }
    }
}
