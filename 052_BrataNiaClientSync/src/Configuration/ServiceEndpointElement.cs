/*
 * Configuration element with required name and serviceType attributes; name is the key that
 * ServiceEndpointCollection uses, and code can only read both values.
 */
using System.Configuration;

namespace BrataNia.Client.Sync.Configuration
{
    public class ServiceEndpointElement : ConfigurationElement
    {
        [ConfigurationProperty("name", IsRequired = true)]
        public string Name
        {
            get
            {
                return (string)this["name"];
            }
        }

        [ConfigurationProperty("serviceType", IsRequired = true)]
        public string ServiceType
        {
            get
            {
                return (string)this["serviceType"];
            }
        }
    }
}
