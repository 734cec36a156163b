/*
 * Configuration element fullUpdate with one optional boolean asyncEnabled, false when absent;
 * IsReadOnly returning false lets code set it at runtime.
 */
using System.Configuration;

namespace BrataNia.Client.Sync.Configuration
{
    public class FullUpdate : ConfigurationElement
    {
        [ConfigurationProperty("asyncEnabled", IsRequired = false, DefaultValue = false)]
        public bool AsyncEnabled
        {
            get { return (bool)this["asyncEnabled"]; }
            set { this["asyncEnabled"] = value; }
        }

        public override bool IsReadOnly()
        {
            return false;
        } 
    }
}
