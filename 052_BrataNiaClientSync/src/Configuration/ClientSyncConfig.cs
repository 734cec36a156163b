/*
 * Maps the clientSync section of the application configuration to typed properties, with one
 * process-wide instance cached by Config.
 */
using System.Configuration;

namespace BrataNia.Client.Sync.Configuration
{
    public class ClientSyncConfig : ConfigurationSection
    {
        private static ClientSyncConfig _config;
        private const string Endpoints = "endpoints";

        public static ClientSyncConfig Config()
        {
            // GetSection returns null when the section is absent; the ?? then repeats the lookup
            // on every later call instead of caching null.
            return _config ?? (_config = (ClientSyncConfig) ConfigurationManager.GetSection("clientSync"));
        }

        /// <summary>
        /// The endpoints element must be present; its items are written with add, clear and remove
        /// elements as in standard configuration collections.
        /// </summary>
        [ConfigurationProperty(Endpoints, IsRequired = true, IsDefaultCollection = false)]
        [ConfigurationCollection(typeof(ServiceEndpointElement), AddItemName = "add", ClearItemsName = "clear", RemoveItemName = "remove")]
        public ServiceEndpointCollection ServiceEndpoints
        {
            get { return (ServiceEndpointCollection)this[Endpoints]; }
            set { this[Endpoints] = value; }
        }

        [ConfigurationProperty("brataNiaServer")]
        [System.Obsolete("Thais was part of the WebSync implementation. It is no longer used.")]
        public BrataNiaServer Server
        {
            get { return (BrataNiaServer) this["brataNiaServer"]; }
            set { this["brataNiaServer"] = value; }
        }

        /// <summary>
        /// Optional element; the returned object is whatever the configuration system builds for
        /// fileService, present or not.
        /// </summary>
        [ConfigurationProperty("fileService")]
        public BrataNiaFileService FileService
        {
            get { return (BrataNiaFileService)this["fileService"]; }
            set { this["fileService"] = value; }
        }

        [ConfigurationProperty("frontend")]
        public FrontEnd FrontEnd
        {
            get { return (FrontEnd) this["frontend"]; }
            set { this["frontend"] = value; }
        }

        [ConfigurationProperty("fullUpdate", IsRequired = false)]
        public FullUpdate FullUpdateMode
        {
            get { return (FullUpdate) this["fullUpdate"]; }
            set { this["fullUpdate"] = value; }
        }

        /// <summary>
        /// Returning false lets the property setters change values at runtime, which a read-only
        /// configuration element would reject.
        /// </summary>
        public override bool IsReadOnly()
        {
            return false;
        }
    }
}
