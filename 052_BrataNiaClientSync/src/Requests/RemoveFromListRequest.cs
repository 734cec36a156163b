using BrataNia.Common.Xml;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Requests
{
    /// <summary>
    /// A request to remove an list from a document or matter
    /// </summary>
    internal class RemoveFromListRequest : Request
    {
        /// <summary>
        /// Only the Document item type is supported; it is rebuilt as
        /// RemoveFromMatterDocListRequest from the same XML.
        /// </summary>
        protected override Request FromXml(XElement requestXml)
        {
            // Throws if RequestItems is still null after reading, for example when the
            // RequestItems element is missing.
            ReadRequestItems(requestXml);

            if (RequestItems.ItemType == "Document")
            {
                return new RemoveFromMatterDocListRequest().LoadFromXml(requestXml);
            }
            
            throw new BadRequestException("type RemvoeFromList request is unknown : " + RequestItems.ItemType);
        }
    }
}
