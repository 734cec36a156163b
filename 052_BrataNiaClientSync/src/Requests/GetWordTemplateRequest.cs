/*
 * Reads a word template request whose items carry versions. Each RequestItem element becomes a
 * VersionedRequestItem built from that element.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetWordTemplateRequest : Request
    {
        public IEnumerable<VersionedRequestItem> VersionedKeys()
        {
            // Cast is lazy. It throws InvalidCastException during enumeration if any item is not a
            // VersionedRequestItem.
            return RequestItems.ItemKeyList.Cast<VersionedRequestItem>();
        }

        protected override void ReadRequestItems(XElement requestXml)
        {
            var requestItemsXml = requestXml.Element("RequestItems");
            // Without a RequestItems child element, RequestItems is left as it was.
            if (requestItemsXml == null)
                return;
            // Only direct RequestItem children are read, eagerly via ToList. ItemType comes from
            // the Type attribute.
            RequestItems = new RequestItemList
            {
                ItemKeyList = requestItemsXml.Elements("RequestItem").Select(e => new
                    {
                        e,
                        id = XmlHelper.GetAttr<string>(e, "Id")
                    }).Select(a => new
                        {
                            a.e,
                            version = XmlHelper.GetAttrOptional<long>(a.e, "Version")
                        }).Select(a => new VersionedRequestItem(a.e)).ToList(),
                ItemType = XmlHelper.GetAttr<string>(requestItemsXml, "Type")
            };
        }
    }
}
