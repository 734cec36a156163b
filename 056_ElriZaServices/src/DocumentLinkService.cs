/*
 * Builds a link to a document from its entry in a document list. The list's child whose RecordId
 * matches the guid is found. That element's record id, type and name, plus the matter id, are
 * serialized as camel-case JSON and Base64-encoded. The result is appended to
 * MsTeamsIntegrationUrl as the action query parameter.
 */
using ElriZa.Services.Interfaces;
using ElriZa.Services.Contracts;
using System;
using System.Linq;
using System.Xml.Linq;
using ElriZa.Services.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using ElriZa.Utilities.Extensions;

namespace ElriZa.Services
{
    public class DocumentLinkService : IDocumentLinkService
    {
        private readonly IDnsConfigService _dnsConfigService;

        public DocumentLinkService(IDnsConfigService dnsConfigService)
        {
            _dnsConfigService = dnsConfigService;
        }

        public DocumentLink GetDocumentLinkFromDocList(XElement documentXML, string documentGuid, string matterId)
        {
            // Only direct children are searched and the first match wins; when none matches, null
            // is returned instead of a link.
            var docInDocList = documentXML.Elements().Where(a => a.Element("RecordId").Value == documentGuid).FirstOrDefault();

            if (docInDocList != null)
            {
                return GetDocumentLink(docInDocList, matterId);
            }
            else
            {
                return null;
            }
        }

        public DocumentLink GetDocumentLink(XElement documentXML, string matterId)
        {
            string docName = documentXML.Element("Name")?.Value;
            DocumentLinkDetails docTableDetails = new DocumentLinkDetails()
            {
                DocumentId = documentXML.Element("RecordId")?.Value,
                DocType = documentXML.Element("Type")?.Value,
                DocName = docName,
                MatterId = matterId
            };
            // The camel-case resolver turns DocumentId into documentId in the encoded payload;
            // missing Name, RecordId or Type elements leave those properties null.
            string serializedObj = JsonConvert.SerializeObject(docTableDetails, new JsonSerializerSettings { ContractResolver = new CamelCasePropertyNamesContractResolver() });

            return new DocumentLink()
            {
                LinkName = docName,
                LinkUrl = _dnsConfigService.MsTeamsIntegrationUrl + "?action=" + serializedObj.Base64Encode()
            };
        }
    }
}
