/*
 * Holds a document record as received, keeping dates and many ids as raw strings and leaving lists
 * such as attachments, fields, versions and signatures as untyped JArray values.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace ElriZa.Services.Contracts.Models
{
    public class DocumentRecordDTO
    {
        /// <summary>
        /// There are no JSON attributes here, so keys bind by property name, and when reading
        /// Newtonsoft also accepts a case-insensitive match.
        /// </summary>
        public string DocumentId { get; set; }

        public string MatterId { get; set; }

        public string PrecedentId { get; set; }

        public string CustomPrecedentId { get; set; }

        /// <summary>
        /// Nullable ints such as Version, DeleteCode and TemplateVersion stay null when their key
        /// is absent, unlike the bool members, which fall back to false.
        /// </summary>
        public int? Version { get; set; }

        public string Name { get; set; }

        public string Type { get; set; }

        public string FileName { get; set; }

        /// <summary>
        /// CreateDate, LastModified and Timestamp are strings, so no date parsing happens when
        /// reading and callers must parse them.
        /// </summary>
        public string CreateDate { get; set; }

        public int? DeleteCode { get; set; }

        public string LastModified { get; set; }

        /// <summary>
        /// Attachments stays a JArray, so each entry must be read through JToken access.
        /// </summary>
        public JArray Attachments { get; set; }

        public string LastModifiedBy { get; set; }

        public string StaffInitials { get; set; }

        public string ToFrom { get; set; }

        public string TransferMode { get; set; }

        public string FirmId { get; set; }

        public string Timestamp { get; set; }

        /// <summary>
        /// DocTypeId is a string here, whereas DocumentNode holds its document type as a nullable
        /// int.
        /// </summary>
        public string DocTypeId { get; set; }

        public string DefaultTableId { get; set; }

        public string DefaultTableOrder { get; set; }

        public string DefaultPersonId { get; set; }

        public string TemplateName { get; set; }

        public string TemplateId { get; set; }

        public int? TemplateVersion { get; set; }

        public bool UsingContentControls { get; set; }

        public JArray Fields { get; set; }

        public bool Locked { get; set; }

        public string MessageId { get; set; }

        public string AssignedToStaff { get; set; }

        public JArray MacroFields { get; set; }

        public string Number { get; set; }

        public int? BinaryFileSize { get; set; }

        public JArray Items { get; set; }

        public string CreatedBy { get; set; }

        public JArray DocumentVersions { get; set; }

        public JArray Modifications { get; set; }

        public JArray Signatures { get; set; }

        public int? SignatureStatus { get; set; }

        public string InternetMessageId { get; set; }
    }
}
