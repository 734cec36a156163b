/*
 * Parses a delete-record request by lower-casing the RequestItems Type attribute. "Search" in any
 * case yields a DeleteSearchRequest, and every other type raises BadRequestException.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Requests
{
    internal class DeleteRecordRequest
        : Request
    {
        protected override Request FromXml(XElement requestXml)
        {
            var itemType = XmlHelper.GetAttr<string>(requestXml, "RequestItems", "Type").ToLower();
            switch (itemType)
            {
                case "search":
                    return new DeleteSearchRequest().LoadFromXml(requestXml);
                default:
                    {
                        string message = string.Format("delete record of type {0} is not supported.", itemType);
                        throw new BadRequestException(message);
                    }
            }
        }

        public SyncDataType RecordType
        {
            // Enum.Parse here is case-sensitive. An ItemType matching no SyncDataType name makes
            // it throw.
            get { return (SyncDataType)System.Enum.Parse(typeof(SyncDataType), RequestItems.ItemType); }
        }
    }
}
