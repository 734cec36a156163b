/*
 * Wraps a collection of string-keyed pairs so that XmlSerializer writes it as one child element
 * per pair, named by the XML-encoded key, with the value as the element's text. Values go to and
 * from text through the TypeConverter for TValue in the invariant culture. The helper's CopyTo
 * replaces another collection's contents with the wrapped pairs.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace ElriZa.Content.Models
{
    [Serializable]
    public class XmlKeyTextValueListWrapper<TValue> : CollectionWrapper<KeyValuePair<string, TValue>>, IXmlSerializable
    {
        #region Constructors

        public XmlKeyTextValueListWrapper()
            : base(new List<KeyValuePair<string, TValue>>())
        { }

        public XmlKeyTextValueListWrapper(ICollection<KeyValuePair<string, TValue>> baseCollection)
            : base(baseCollection)
        { }

        public XmlKeyTextValueListWrapper(Func<ICollection<KeyValuePair<string, TValue>>> getCollection)
            : base(getCollection)
        { }

        #endregion

        #region Implementation of IXmlSerializable

        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            var entryConverter = TypeDescriptor.GetConverter(typeof(TValue));

            XmlKeyValueListHelper.ReadXml(reader, this, entryConverter);
        }

        public void WriteXml(XmlWriter writer)
        {
            var entryConverter = TypeDescriptor.GetConverter(typeof(TValue));

            XmlKeyValueListHelper.WriteXml(writer, this, entryConverter);
        }

        #endregion
    }

    public static class XmlKeyValueListHelper
    {
        #region Methods (3)

        // Public Methods (3) 
        public static void CopyTo<TValue>(this XmlKeyTextValueListWrapper<TValue> collection, ICollection<KeyValuePair<string, TValue>> dictionary)
        {
            // A null wrapper clears the target, and a wrapper over that same target leaves it
            // unchanged. Otherwise the pairs are listed before the target is cleared and refilled.
            if (dictionary == null)
                throw new ArgumentNullException("dictionary");

            if (collection == null)
            {
                dictionary.Clear();
                return;
            }

            if (collection.IsWrapperFor(dictionary))
                return;

            List<KeyValuePair<string, TValue>> list = collection.ToList();
            dictionary.Clear();
            foreach (var kvp in list)
                dictionary.Add(kvp);
        }

        public static void ReadXml<T>(XmlReader reader, ICollection<KeyValuePair<string, T>> collection, TypeConverter typeConverter)
        {
            // An empty container element is consumed and adds nothing.
            if (reader.IsEmptyElement)
            {
                reader.Read();
                return;
            }

            reader.ReadStartElement();
            while (reader.NodeType == XmlNodeType.Element)
            {
                string key = XmlConvert.DecodeName(reader.Name);
                string stringValue;
                // A self-closing child such as <count /> gives an empty string. Otherwise
                // ReadElementContentAsString reads the text and moves past the end tag, so the
                // loop lands on the next child or on the container's end tag.
                if (reader.IsEmptyElement)
                {
                    stringValue = String.Empty;
                    reader.Read();
                }
                else
                {
                    stringValue = reader.ReadElementContentAsString();
                }
                collection.Add(new KeyValuePair<string, T>(key, (T)typeConverter.ConvertFromInvariantString(stringValue)));
            }

            reader.ReadEndElement();
        }

        /// <summary>
        /// For example, the pair ("count", 3) is written as &lt;count&gt;3&lt;/count&gt;, and the
        /// serializer supplies the container element itself.
        /// </summary>
        public static void WriteXml<T>(XmlWriter writer, ICollection<KeyValuePair<string, T>> collection, TypeConverter typeConverter)
        {
            foreach (KeyValuePair<string, T> entry in collection)
            {
                writer.WriteStartElement(XmlConvert.EncodeName(entry.Key));
                writer.WriteValue(typeConverter.ConvertToInvariantString(entry.Value));
                writer.WriteEndElement();
            }
        }

        #endregion
    }
}
