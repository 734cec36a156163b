/*
 * Typed collection of ServiceEndpointElement entries keyed by Name, supporting add, remove and
 * clear entries in configuration; each method wraps a protected ConfigurationElementCollection
 * base call.
 */
using System.Configuration;

namespace BrataNia.Client.Sync.Configuration
{
    public class ServiceEndpointCollection : ConfigurationElementCollection
    {
        protected override ConfigurationElement CreateNewElement()
        {
            return new ServiceEndpointElement();
        }

        /// <summary>
        /// Name is the key, so string lookups and Remove(string) match on the element's name
        /// attribute.
        /// </summary>
        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((ServiceEndpointElement)element).Name;
        }

        public override ConfigurationElementCollectionType CollectionType
        {
            get
            {
                return ConfigurationElementCollectionType.AddRemoveClearMap;
            }
        }

        public ServiceEndpointElement this[int index]
        {
            get { return (ServiceEndpointElement)this.BaseGet(index); }
        }

        /// <summary>
        /// new hides the inherited ConfigurationElement string indexer, so here a string looks up
        /// an element by key, and an unknown name yields null.
        /// </summary>
        public new ServiceEndpointElement this[string name]
        {
            get { return (ServiceEndpointElement)BaseGet(name); }
        }

        public void Add(ServiceEndpointElement element)
        {
            BaseAdd(element);
        }

        public void Remove(int index)
        {
            BaseRemoveAt(index);
        }

        public void Remove(string name)
        {
            BaseRemove(name);
        }

        public void Remove(ServiceEndpointElement element)
        {
            BaseRemove(element);
        }

        public void Clear()
        {
            BaseClear();
        }
    }
}
