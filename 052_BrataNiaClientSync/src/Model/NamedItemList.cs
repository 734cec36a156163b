/*
 * Wraps a list of named items, exposing the root's LastUpdated attribute and a lookup of items by
 * their exact text.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;


namespace BrataNia.Client.Sync.Model
{
    public class NamedItemList : LeapData
    {
        public NamedItemList(XElement itemsXml)
            : base(itemsXml)
        {
        }

        public DateTime LastUpdated => XmlHelper.GetAttr<DateTime>(Data, "LastUpdated");

        public NamedItem FindByText(string text)
        {
            // Only items under List/Items are searched, and null is returned when no item has that
            // text.
            var ins = XmlHelper.Find(Data, $"List/Items/Item[Text=\"{text}\"]");
            return ins != null ? new NamedItem(ins) : null;
        }
    }
}
