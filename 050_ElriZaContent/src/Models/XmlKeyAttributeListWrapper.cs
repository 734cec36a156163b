/*
 * Wraps a collection of string-keyed pairs so that XmlSerializer writes it as one child element
 * per pair, named by the XML-encoded key, with the value in a Format attribute. Values are turned
 * to and from text with the TypeConverter registered for TValue, using the invariant culture. The
 * helper class does the reading and writing, and CopyTo moves the wrapped pairs into another
 * collection.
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
    public class XmlKeyAttributeListWrapper<TValue> : CollectionWrapper<KeyValuePair<string, TValue>>, IXmlSerializable
    {
        #region Constructors

        public XmlKeyAttributeListWrapper()
            : base(new List<KeyValuePair<string, TValue>>())
        { }

        public XmlKeyAttributeListWrapper(ICollection<KeyValuePair<string, TValue>> baseCollection)
            : base(baseCollection)
        { }

        public XmlKeyAttributeListWrapper(Func<ICollection<KeyValuePair<string, TValue>>> getCollection)
            : base(getCollection)
        { }

        #endregion

        #region Implementation of IXmlSerializable

        /// <summary>
        /// Returns null, as IXmlSerializable implementations do when they supply no schema.
        /// </summary>
        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            TypeConverter entryConverter = TypeDescriptor.GetConverter(typeof(TValue));

            XmlKeyAttributeListHelper.ReadXml(reader, this, entryConverter);
        }

        public void WriteXml(XmlWriter writer)
        {
            TypeConverter entryConverter = TypeDescriptor.GetConverter(typeof(TValue));

            XmlKeyAttributeListHelper.WriteXml(writer, this, entryConverter);
        }

        #endregion
    }

    public static class XmlKeyAttributeListHelper
    {
        #region Methods (3)

        // Public Methods (3) 
        public static void CopyTo<TValue>(this XmlKeyAttributeListWrapper<TValue> collection, ICollection<KeyValuePair<string, TValue>> dictionary)
        {
            // Replaces the target's contents with the wrapped pairs. A null wrapper just clears
            // the target, and a wrapper already built over that same target leaves it as it is.
            if (dictionary == null)
                throw new ArgumentNullException("dictionary");

            if (collection == null)
            {
                dictionary.Clear();
                return;
            }

            if (collection.IsWrapperFor(dictionary))
                return;

            // The pairs are copied into a list before the target is cleared, so the copy is
            // complete first.
            List<KeyValuePair<string, TValue>> list = collection.ToList();
            dictionary.Clear();
            foreach (var kvp in list)
                dictionary.Add(kvp);
        }

        public static void ReadXml<T>(XmlReader reader, ICollection<KeyValuePair<string, T>> collection, TypeConverter typeConverter)
        {
            // An empty container element such as <Items /> is consumed and adds no pairs.
            if (reader.IsEmptyElement)
            {
                reader.Read();
                return;
            }

            reader.ReadStartElement();
            // Each child element is one pair, and the loop ends at the container's end tag, which
            // ReadEndElement then consumes.
            while (reader.NodeType == XmlNodeType.Element)
            {
                string key = XmlConvert.DecodeName(reader.Name);
                string stringValue = String.Empty;
                if (!reader.HasAttributes)
                {
                    stringValue = String.Empty;
                    reader.Read();
                }
                else
                {
                    // The empty-element flag is read before moving to the attribute, because after
                    // MoveToAttribute the reader sits on an attribute node.
                    bool isEmptyElement = reader.IsEmptyElement;
                    if (reader.MoveToAttribute("Format")) if (reader.ReadAttributeValue()) stringValue = reader.Value;
                    reader.Read();
                    if (!isEmptyElement)
                    {
                       reader.ReadEndElement();

                    }
                }

                // A child element with no attributes is converted from an empty string.
                collection.Add(new KeyValuePair<string, T>(key, (T)typeConverter.ConvertFromInvariantString(stringValue)));
            }

            reader.ReadEndElement();
        }

        /// <summary>
        /// Writes only the child elements; the serializer writes the container element around them.
        /// For example, the pair ("my key", 5) becomes &lt;my_x0020_key Format="5" /&gt;.
        /// </summary>
        public static void WriteXml<T>(XmlWriter writer, ICollection<KeyValuePair<string, T>> collection, TypeConverter typeConverter)
        {
            foreach (KeyValuePair<string, T> entry in collection)
            {
                writer.WriteStartElement(XmlConvert.EncodeName(entry.Key));
                writer.WriteAttributeString("Format", typeConverter.ConvertToInvariantString(entry.Value));
                writer.WriteEndElement();
            }
        }

        #endregion
    }
}
