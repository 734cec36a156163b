/*
 * Carries a flat set of identifiers and settings for a document session, such as region, firm,
 * matter, template, document and user values, each mapped by XmlSerializer to a lowerCamelCase
 * element name. It has no behaviour of its own; data is only read and written through its
 * properties.
 */
using System;
using System.Xml.Serialization;

namespace ElriZa.Content.Models
{
    /// <summary>
    /// The strings in the XmlElement attributes, not the property names, define the XML shape, so
    /// renaming a property leaves the XML unchanged while changing an attribute string stops
    /// existing XML from filling that property.
    /// </summary>
    public class TalveRexumentData
    {
        [XmlElement("region")]
        public string Region { get; set; }

        [XmlElement("apiToken")]
        public string ApiToken { get; set; }

        [XmlElement("firmId")]
        public string FirmId { get; set; }

        [XmlElement("matterId")]
        public string MatterId { get; set; }

        [XmlElement("templateId")]
        public string TemplateId { get; set; }

        /// <summary>
        /// IsCustom, like IsPrecedent, is kept as a string, so whatever text the XML holds is
        /// stored as-is without being parsed.
        /// </summary>
        [XmlElement("isCustom")]
        public string IsCustom { get; set; }

        [XmlElement("server")]
        public string Server { get; set; }

        /// <summary>
        /// Unlike the string flags, this is a bool, so XmlSerializer accepts only XML boolean text
        /// such as true, false, 1 or 0 here and fails on any other text.
        /// </summary>
        [XmlElement("isReady")]
        public bool IsReady { get; set; }

        [XmlElement("action")]
        public string Action { get; set; }

        [XmlElement("defaultTableId")]
        public string DefaultTableId { get; set; }

        [XmlElement("defaultTableOrder")]
        public string DefaultTableOrder { get; set; }

        [XmlElement("defaultPersonInstance")]
        public string DefaultPersonInstance { get; set; }

        [XmlElement("isPrecedent")]
        public string IsPrecedent { get; set; }

        [XmlElement("mode")]
        public Mode Mode { get; set; }

        [XmlElement("matterTypeId")]
        public string MatterTypeId { get; set; }

        [XmlElement("state")]
        public string State { get; set; }

        [XmlElement("sessionId")]
        public string SessionId { get; set; }

        [XmlElement("appId")]
        public string AppId { get; set; }

        [XmlElement("precedentId")]
        public string PrecedentId { get; set; }

        [XmlElement("documentId")]
        public string DocumentId { get; set; }

        [XmlElement("documentNumber")]
        public string DocumentNumber { get; set; }

        /// <summary>
        /// Read and written in XML schema dateTime format; when the element is absent the property
        /// keeps DateTime.MinValue.
        /// </summary>
        [XmlElement("documentCreationDate")]
        public DateTime DocumentCreationDate { get; set; }

        [XmlElement("instanceId")]
        public string InstanceId { get; set; }

        [XmlElement("invoiceId")]
        public string InvoiceId { get; set; }

        [XmlElement("wordStyleId")]
        public string WordStyleId { get; set; }

        [XmlElement("appliedWordStyleVersionId")]
        public string AppliedWordStyleVersionId { get; set; }

        [XmlElement("officeAddInUrl")]
        public string OfficeAddInUrl { get; set; }

        [XmlElement("hostType")]
        public string HostType { get; set; }

        [XmlElement("usedByPrecedentId")]
        public string UsedByPrecedentId { get; set; }

        [XmlElement("usedByPrecedentName")]
        public string UsedByPrecedentName { get; set; }

        [XmlElement("precedentClass")]
        public string PrecedentClass { get; set; }

        [XmlElement("environment")]
        public string Environment { get; set; }

        [XmlElement("userId")]
        public string UserId { get; set; }

        [XmlElement("documentName")]
        public string DocumentName { get; set; }

        [XmlElement("documentVersionId")]
        public string DocumentVersionId { get; set; }

        [XmlElement("predefinedSavePath")]
        public string PredefinedSavePath { get; set; }

        [XmlElement("isCoauthoringDocument")]
        public bool IsCoauthoringDocument { get; set; }

        /// <summary>
        /// XmlSerializer needs a public parameterless constructor to create instances while reading
        /// XML.
        /// </summary>
        public TalveRexumentData()
        { }
    }
}
