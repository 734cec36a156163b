/*
 * Reads the request items into VersionedRequestItem objects, one per RequestItem element, and
 * takes the list type from the Type attribute. Without a RequestItems element, RequestItems is
 * left unchanged. The item sequence is lazy, so its attribute reads run only when it is
 * enumerated.
 */
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetCustomPrecedentChangeHistoryRequest
        : Request
    {
        protected override void ReadRequestItems(XElement requestXml)
        {
            var requestItemsXml = requestXml.Element("RequestItems");
            if (requestItemsXml == null)
                return;

            RequestItems = new RequestItemList
            {
                ItemKeyList = requestItemsXml.Elements("RequestItem")
                    .Select(e => new { e, Id = XmlHelper.GetAttr<string>(e, "Id") })
                    .Select(a => new { a, Version = XmlHelper.GetAttrOptional<long>(a.e, "Version") })
                    .Select(a => new VersionedRequestItem(a.a.e)),
                ItemType = XmlHelper.GetAttr<string>(requestItemsXml, "Type")
            };
        }
    }
}
