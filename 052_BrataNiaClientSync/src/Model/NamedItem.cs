/*
 * Exposes the Text and Order child values of one item element, both read as required strings on
 * each access.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class NamedItem : LeapData
    {
        public NamedItem(XElement itemXml)
            : base(itemXml)
        {
        }

        public string Text => XmlHelper.Get<string>(Data, "Text");

        public string Order => XmlHelper.Get<string>(Data, "Order");
    }
}
