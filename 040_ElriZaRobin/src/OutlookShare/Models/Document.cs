/*
 * XML-serializable record describing a stored document. Each property maps to a child element of
 * the same name under a Document root. Every value, including ids and the creation time, is
 * carried as a string, so deserialization does no type conversion.
 */
using System;
using System.Xml.Serialization;

namespace ElriZa.Robin.OutlookShare.Models
{
    [XmlRoot(ElementName = "Document")]
    public class Document
    {
        [XmlElement(ElementName = "RecordId")]
        public string RecordId { get; set; }

        [XmlElement(ElementName = "MatterId")]
        public string MatterId { get; set; }

        [XmlElement(ElementName = "DeleteCode")]
        public string DeleteCode { get; set; }

        [XmlElement(ElementName = "Name")]
        public string Name { get; set; }

        [XmlElement(ElementName = "ToFrom")]
        public string ToFrom { get; set; }

        [XmlElement(ElementName = "Type")]
        public string Type { get; set; }

        [XmlElement(ElementName = "TransferMode")]
        public string TransferMode { get; set; }

        /// <summary>
        /// Kept as raw text, so any date parsing is up to the caller.
        /// </summary>
        [XmlElement(ElementName = "Created")]
        public string Created { get; set; }

        [XmlElement(ElementName = "StaffInitials")]
        public string StaffInitials { get; set; }

        [XmlElement(ElementName = "ModifiedBy")]
        public string ModifiedBy { get; set; }

        [XmlElement(ElementName = "BaseVersion")]
        public string BaseVersion { get; set; }

        [XmlElement(ElementName = "DocumentTypeId")]
        public string DocumentTypeId { get; set; }
    }
}
