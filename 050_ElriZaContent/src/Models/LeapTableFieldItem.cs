/*
 * Holds a row of named text values; XmlValue serializes FieldList as Item elements, its getter
 * wrapping the live dictionary and its setter copying deserialized entries into it, creating it if
 * null.
 */
#region

using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

#endregion

namespace ElriZa.Content.Models
{
    public class LeapTableFieldItem
    {
        [XmlIgnore]
        public Dictionary<string, string> FieldList { get; set; }

        [XmlElement("Item")]
        public XmlKeyTextValueListWrapper<string> XmlValue
        {
            get => new XmlKeyTextValueListWrapper<string>(() => FieldList);
            set
            {
                XmlKeyValueListHelper.CopyTo(value, FieldList = FieldList ?? new Dictionary<string, string>());
            }
        }

        public LeapTableFieldItem()
        {
            FieldList = new Dictionary<string, string>();
        }
    }
}
