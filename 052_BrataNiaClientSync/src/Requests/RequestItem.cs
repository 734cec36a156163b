/*
 * Wraps one request item element, reading its Id and Guid attributes and its named child elements
 * on demand.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    public class RequestItem
    {
        protected readonly XElement itemXml;

        public RequestItem(XElement itemXml)
        {
            this.itemXml = itemXml;
        }

        public T GetId<T>()
        {
            return itemXml.GetAttr<T>("Id");
        }

        public Guid GetGuid()
        {
            return itemXml.GetAttr<Guid>("Guid");
        }

        /// <summary>
        /// Returns null when the item has no child element with that name.
        /// </summary>
        public XElement GetXml(string name)
        {
            return itemXml.Element(name);
        }

        /// <summary>
        /// A copy of the item's element, with its attributes and payload.
        /// </summary>
        public XElement ToXml()
        {
            return new XElement(itemXml);
        }
    }
}
