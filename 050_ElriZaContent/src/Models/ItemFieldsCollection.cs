/*
 * Stores item fields as a string-to-string dictionary and writes them to XML and reads them back
 * through a key/value list wrapper. The XmlValue property bridges the dictionary and the wrapper,
 * and ReadXml and WriteXml both go through it. ValueEquals compares two collections entry by
 * entry.
 */
using ElriZa.Content.Extensions;
using ElriZa.Content.Models;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace ElriZa.Content.Models
{
    public class ItemFieldsCollection : IXmlSerializable, IValueEquatable<ItemFieldsCollection>
    {
        [XmlIgnore]
        public Dictionary<string, string> FieldList { get; set; }

        public XmlKeyTextValueListWrapper<string> XmlValue
        {
            get
            {
                // The wrapper gets a delegate rather than the dictionary itself, so it reads
                // whatever FieldList holds when it is used.
                return new XmlKeyTextValueListWrapper<string>(() => FieldList);
            }
            set
            {
                // A null FieldList is replaced with a new dictionary before copying, and entries
                // are copied into the existing dictionary instead of replacing it.
                var dictionary = FieldList ?? new Dictionary<string, string>();
                FieldList = dictionary;
                XmlKeyValueListHelper.CopyTo(value, dictionary);
            }

        }

        public ItemFieldsCollection()
        {
            FieldList = new Dictionary<string, string>();
        }

        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            XmlValue.ReadXml(reader);
        }

        public void WriteXml(XmlWriter writer)
        {
            XmlValue.WriteXml(writer);
        }


        public bool IsAllEmpty()
        {
            // An empty dictionary counts as all empty, because All returns true when there are no
            // values.
            return FieldList.Values.All(a => string.IsNullOrEmpty(a));
        }

        /// <summary>
        /// Collections are equal when they hold the same keys with equal values.
        /// </summary>
        public bool ValueEquals(ItemFieldsCollection other)
        {
            // Equal counts plus every key of this collection being found in the other means both
            // collections have the same key set.
            if (FieldList.Count != other.FieldList.Count) return false;
            string otherValue;
            foreach (var key in FieldList.Keys)
            {
                // Values are compared with ordinal string equality, so "a" and "A" differ.
                if (!other.FieldList.TryGetValue(key, out otherValue) || FieldList[key] != otherValue) return false;
            }
            return true;
        }

    }
}
