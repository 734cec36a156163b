/*
 * Holds a request's items together with their type name, and writes them as a RequestItems element
 * carrying a Type attribute.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Requests
{
    public class RequestItemList
    {
        public string ItemType { get; set; }
        public IEnumerable<RequestItem> ItemKeyList { get; set; }

        public IEnumerable<XElement> ItemList
        {
            // Picks each item's child element named after ItemType; items without such a child
            // give null entries.
            get { return ItemKeyList.Select(i => i.GetXml(ItemType)); }
        }

        public XElement ToXml()
        {
           var requestItemListXml =
               new XElement("RequestItems",
                            new XAttribute("Type", ItemType));

            foreach (RequestItem item in ItemKeyList)
            {
                requestItemListXml.Add(item.ToXml());
            }

            return requestItemListXml;
        }
    }
}
