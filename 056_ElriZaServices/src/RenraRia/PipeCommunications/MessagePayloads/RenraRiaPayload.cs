/*
 * Plain data carrier for a pipe request, shaped for XmlSerializer. Each public property becomes an
 * element named after it, except the three marked with XmlElement, and bool properties missing
 * from the XML stay false.
 */
using System.Xml.Serialization;

namespace ElriZa.Services.RenraRia.PipeCommunications.MessagePayloads
{
    public class RenraRiaPayload
    {
        public string Action { get; set; }
        public string DefaultTable { get; set; }
        /// <summary>
        /// Serialized as Document_Path rather than DocumentPath, so the XML exchanged must use that
        /// spelling.
        /// </summary>
        [XmlElement("Document_Path")] public string DocumentPath { get; set; }
        public string DocumentId { get; set; }
        public string MatterTypeId { get; set; }
        public string Name { get; set; }
        public string Origin { get; set; }
        public string State { get; set; }
        public string PrecedentId { get; set; }
        public string ProjectId { get; set; }
        public string CountryCode { get; set; }
        public string Region { get; set; }
        public bool ChangeTemplate { get; set; }
        public bool TestProject { get; set; }
        public bool Wordbill { get; set; }
        public string WordApp { get; set; }
        public bool AutoSave { get; set; }
        public string Environment { get; set; }
        /// <summary>
        /// Element name is JS_SessionId; because it is fixed by the attribute, renaming the
        /// property does not change the XML.
        /// </summary>
        [XmlElement("JS_SessionId")] public string JsSessionId { get; set; }
        public string MatterId { get; set; }
        public bool LockedForEditing { get; set; }
        [XmlElement("Code_Document")] public string CodeDocument { get; set; }
        public string Server { get; set; }
        public bool ReplaceDefaultReference { get; set; }
        public bool PasteIntoContainerThenMerge { get; set; }
        public bool ForceRename { get; set; }
        /// <summary>
        /// Deprecated in favour of AuthCode and AuthCodeVerifier.
        /// </summary>
        [System.Obsolete("Deprecated in favour of AuthCode and AuthCodeVerifier.")]
        public string LEAPAuthToken { get; set; }
        /// <summary>
        /// Deprecated in favour of AuthCode and AuthCodeVerifier.
        /// </summary>
        [System.Obsolete("Deprecated in favour of AuthCode and AuthCodeVerifier.")]
        public string RefreshToken { get; set; }
        /// <summary>
        /// Together with AuthCodeVerifier, this replaces the two obsolete token properties above;
        /// those still compile but raise obsolete warnings.
        /// </summary>
        public string AuthCode { get; set; }
        public string AuthCodeVerifier { get; set; }
        public string TOTPSecret { get; set; }
    }
}
