/*
 * Declares the WCF REST endpoints, mapped by WebGet and WebInvoke URI templates, for reading
 * matter data, looking up UK postcodes and posting documents, searches, usage records and card
 * indexes. GET operations bind query-string values to parameters by template variable name, which
 * WCF matches case-insensitively, so {firmid} fills firmId. Each POST operation takes the whole
 * request body as its body parameter because BodyStyle is Bare. Responses are XML unless
 * ResponseFormat says JSON, and most POSTs answer with a PutResult.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Web;
using BrataNia.Contracts.DataContracts;
using System.Xml.Linq;
using System.IO;

namespace BrataNia.Contracts.ServiceContracts
{
    [ServiceContract(Namespace = "http://bratania.example/svc")]
    public interface IRestDataService
    {
        [OperationContract]
        [WebGet(UriTemplate = "xml/matter_doc_list?firmId={firmid}&matterId={matterid}")]
        XElement GetMatterDocList(Guid firmId, Guid matterId);

        /// <summary>
        /// The query key here is firm_id, not firmId as in the other templates. The returned Stream
        /// is written to the response body as it is, not serialized.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "xml/matter_list?firm_id={firmid}")]
        Stream GetMatterList(Guid firmId);

        [OperationContract]
        [WebGet(UriTemplate = "xml/matter?firmId={firmid}&matterId={matterid}")]
        XElement GetMatterXml(Guid firmId, Guid matterId);

        /// <summary>
        /// Returns an array, so a lookup can yield several entries or none, sent as a JSON array.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "json/ukpostcode?code={postcode}", ResponseFormat = WebMessageFormat.Json)]
        UKPostcode[] GetUKPostcode(string postcode);

        /// <summary>
        /// With the Bare body style, the POSTed XML document itself becomes documentXml, with no
        /// wrapper element named after the parameter.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST",
            UriTemplate = "put/xml/document",
            BodyStyle = WebMessageBodyStyle.Bare,
            RequestFormat = WebMessageFormat.Xml,
            ResponseFormat = WebMessageFormat.Json)]
        PutResult SaveDocumentXml(XElement documentXml);

        [OperationContract]
        [WebInvoke(Method = "POST",
            UriTemplate = "post/usage",
            BodyStyle = WebMessageBodyStyle.Bare,
            RequestFormat = WebMessageFormat.Json,
            ResponseFormat = WebMessageFormat.Json)]
        PutResult SaveUsage(Usage usage);

        /// <summary>
        /// Returns nothing, so the response has no body even though ResponseFormat is set to JSON.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST",
            UriTemplate = "post/dashboard/document",
            BodyStyle = WebMessageBodyStyle.Bare,
            RequestFormat = WebMessageFormat.Json,
            ResponseFormat = WebMessageFormat.Json)]
        void SaveDocumentUsage(DocumentUsage usage);
      
        [OperationContract]
        [WebInvoke(Method = "POST",
            UriTemplate = "put/xml/search",
            BodyStyle = WebMessageBodyStyle.Bare,
            RequestFormat = WebMessageFormat.Xml,
            ResponseFormat = WebMessageFormat.Json)]
        PutResult SaveSearchXml(XElement searchXml);

        [OperationContract]
        [WebInvoke(Method = "POST",
            UriTemplate = "put/xml/card/index",
            BodyStyle = WebMessageBodyStyle.Bare,
            RequestFormat = WebMessageFormat.Xml,
            ResponseFormat = WebMessageFormat.Json)]
        PutResult IndexCard(XElement cardXml);

        [OperationContract]
        [WebInvoke(Method = "POST",
            UriTemplate = "put/xml/cardmatter/index",
            BodyStyle = WebMessageBodyStyle.Bare,
            RequestFormat = WebMessageFormat.Xml,
            ResponseFormat = WebMessageFormat.Json)]
        PutResult IndexFirmsCardMatters(XElement cardXml);

        /// <summary>
        /// Both Guids come from the query string, and a value that does not parse as a Guid fails
        /// conversion before the method is reached.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "get/asyncresult?firmId={firmId}&requestId={requestId}",  ResponseFormat = WebMessageFormat.Json)]
        AsyncResponse GetAsyncResult(Guid firmId, Guid requestId);

        /// <summary>
        /// No ResponseFormat is given, so the bool is returned in the default XML format.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "get/pendingrequest?firmId={firmId}")]
        bool HasPendingRollbackRequest(Guid firmId);

        [OperationContract]
        [WebGet(UriTemplate = "post/specialfees?firmId={firmId}")]
        void DistributeSpecialFees(Guid firmId);

        /// <summary>
        /// firmId is a string because it sits in a path segment of the template, and WCF binds path
        /// variables only to string parameters. The unwrapped body fills matterDocFolderXml.
        /// </summary>
        [OperationContract]
        [WebInvoke(Method = "POST",
            UriTemplate = "put/xml/matterdocfolder/{firmId}",
            BodyStyle = WebMessageBodyStyle.Bare,
            RequestFormat = WebMessageFormat.Json,
            ResponseFormat = WebMessageFormat.Json)]
        PutResult SaveMatterDocFolderXml(string firmId, XElement matterDocFolderXml);
    }
}
