/*
 * Turns a generic record request into the concrete request type named by the Type attribute of its
 * RequestItems element. FromXml parses that attribute into a SyncDataType, creates a new instance
 * of the matching subclass and lets it load itself from the same XML. The returned object, not
 * this one, is what handlers receive, so Type="Table" yields a GetTableRequest.
 */
using System;
using System.Xml.Linq;
using BrataNia.Contracts.DataContracts;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    class GetRecordRequest : Request
    {
        protected override void ReadOtherInfo(XElement requestXml)
        {
            //Nothing to do here
        }

        protected override void AttachOtherInfoXml(XElement requestXml)
        {
            //Nothing to do here
        }

        protected override Request FromXml(XElement requestXml)
        {
            // Enum.Parse is case-sensitive and throws ArgumentException for a name that is not a
            // SyncDataType member. A numeric string parses even when no member has that value, and
            // then falls to the default branch.
            var syncDataType = (SyncDataType)Enum.Parse(typeof(SyncDataType), XmlHelper.GetAttr<string>(XmlHelper.Find(requestXml, "RequestItems"), "Type"));
            
            switch (syncDataType)
            {
                case SyncDataType.History:
                    return new GetDocumentHistoryRequest().LoadFromXml(requestXml);
                case SyncDataType.Precendent:
                    return new GetPrecedentRequest().LoadFromXml(requestXml);
                case SyncDataType.Document:
                    return new GetDocumentRequest().LoadFromXml(requestXml);
                case SyncDataType.Table:
                    return new GetTableRequest().LoadFromXml(requestXml);
                case SyncDataType.CustomPrecedentChangeHistory:
                    return new GetCustomPrecedentChangeHistoryRequest().LoadFromXml(requestXml);
                case SyncDataType.PrecedentChangeHistoryList:
                    return new GetPrecedentChangeHistoryListRequest().LoadFromXml(requestXml);
                case SyncDataType.Search:
                    return new GetSearchRequest().LoadFromXml(requestXml);
                case SyncDataType.Template:
                    return new GetWordTemplateRequest().LoadFromXml(requestXml);
                case SyncDataType.TemplateVersionList:
                    return new GetWordTemplateVersionListRequest().LoadFromXml(requestXml);
                default:
                    // Any SyncDataType value without a case above ends here and is rejected as a
                    // BadRequestException.
                    throw new BadRequestException(string.Format("Requested Record Type {0} not supported ", syncDataType));
            }
        }
    }
}
