using System.Xml.Linq;
using Newtonsoft.Json;

namespace LEAPMessenger
{
    /// <summary>
    /// Represents a message to open a document in LEAP but not associated to an email.  
    /// For example, to launch Word, create a new Word documents and add it to the matter.
    /// </summary>
    public class OpenDocumentMessage : BaseMessage
    {
        /// <summary>
        /// Gets or sets the document ID of the document to open.  This is a value from the Documents List "ID" column
        /// i.e. from the left hand most column in the Documents List.
        /// </summary>
        [JsonProperty("documentId")]
        public string DocumentId { get; set; }

        /// <summary>
        /// NOT YET IMPLEMENTED - Gets or sets the document type (for example Word, WordPerfect) of the document to open.
        /// </summary>
        [JsonProperty("docType")]
        public string DocumentType { get; set; }

        /// <summary>
        /// NOT YET IMPLEMENTED - Gets or sets the document name of the document to open.
        /// </summary>
        [JsonProperty("docName")]
        public string DocumentName { get; set; }

        /// <summary>
        /// Only DocumentId is written; DocumentType and DocumentName are deserialized from the link
        /// but never reach the XML. A single Document element is always wrapped in a Documents
        /// list.
        /// </summary>
        public override XElement ToXml()
        {
            XElement xml = base.ToXml();
            XElement documents = new XElement("Documents");
            documents.Add(new XElement("Document", DocumentId));
            xml.Add(documents);
            return xml;
        }
    }
}
