/*
 * A generic repository that joins an XML converter for T to a data store. Each read fetches the
 * root element for the converter's namespace from the store and hands it to the converter. Each
 * write has the converter produce XML and passes it to the store along with the converter's
 * config. The config's IsSingleEntityOnly flag decides which reads are allowed. List and Get are
 * for collections, and GetSingleEntity is for a part that holds one entity.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace ElriZa.Content.Repository
{
    public class EntityRepository<T, TDataStore> : IRepository<T> where TDataStore : IDataStore
    {
        private IXmlConverter<T> _xmlConverter;
        private TDataStore _dataStore;

        public EntityRepository(
            IXmlConverter<T> xmlConverter,
            TDataStore dataStore)
        {
            _xmlConverter = xmlConverter;
            _dataStore = dataStore;
        }

        /// <summary>
        /// A store with no part for this namespace gives an empty list, not null.
        /// </summary>
        public List<T> List()
        {
            if (_xmlConverter.Config.IsSingleEntityOnly)
                throw new InvalidOperationException("This operation is invalid for single entity.");

            var elemXml = _dataStore.Get(_xmlConverter.xmlNamespace());
            if (elemXml == null)
                return new List<T>();
            return _xmlConverter.ToListOfModel(elemXml);
        }

        public IDictionary<string, string> GetRootAttributes()
        {
            var elemXml = _dataStore.Get(_xmlConverter.xmlNamespace());
            if (elemXml == null)
                return new Dictionary<string, string>();
            // The root is serialized back to a string because the converter's attribute methods
            // take XML text.
            return _xmlConverter.GetRootAttributes(elemXml.ToString());
        }

        public string GetRootAttribute(string name)
        {
            var elemXml = _dataStore.Get(_xmlConverter.xmlNamespace());
            if (elemXml != null)
                return _xmlConverter.GetRootAttribute(elemXml.ToString(), name);
            else
                return string.Empty;
        }

        public T GetSingleEntity()
        {
            if (_xmlConverter.Config.IsSingleEntityOnly == false)
                throw new InvalidOperationException("This operation is for single entity only.");

            var elemXml = _dataStore.Get(_xmlConverter.xmlNamespace());
            if (elemXml != null)
                return _xmlConverter.ToModel(elemXml);
            // With no stored part, the caller gets default(T), which is null for reference types.
            return default;
        }

        /// <summary>
        /// Replaces the whole stored content with the serialized list. The root attributes, when
        /// given, go to the converter so it can write them on the root.
        /// </summary>
        public void Save(List<T> list, Dictionary<string, string> rootAttributes = null)
            => _dataStore.Save(_xmlConverter.Config, _xmlConverter.ToXml(list, rootAttributes));

        public void Save(T entity)
            => _dataStore.Save(_xmlConverter.Config, _xmlConverter.ToXml(entity));

        /// <summary>
        /// position is passed to the store unchanged. In the spreadsheet store, -1 or an index past
        /// the end appends a new item, and an existing id is replaced in place.
        /// </summary>
        public void AddOrUpdate(T entity, string id, int position = -1)
            => _dataStore.AddOrUpdate(
                _xmlConverter.Config,
                id,
                _xmlConverter.ToXml(entity, id),
                position);

        public void Remove(params string[] ids) => _dataStore.Remove(_xmlConverter.Config, ids);

        public T Get(string id)
        {
            if (_xmlConverter.Config.IsSingleEntityOnly)
                throw new InvalidOperationException("This operation is invalid for single entity.");

            var elem = _dataStore.GetById(_xmlConverter.Config, id);
            if (elem != null)
            {
                // When the id sits on the entity tag, the stored element is renamed to the
                // configured ElementName, in the entity namespace when one applies. The converter
                // then sees the tag name it expects before parsing.
                if (_xmlConverter.Config.HasIdOnEntityTag == true)
                {
                    XNamespace ns = _xmlConverter.Config.EntityHasNamespace ? _xmlConverter.Config.XmlNameSpace : string.Empty;
                    elem.Name = ns + _xmlConverter.Config.ElementName;
                }

                return _xmlConverter.ToModel(elem.ToString());
            }
            return default;
        }
    }
}
