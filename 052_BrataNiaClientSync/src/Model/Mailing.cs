/*
 * Wraps one mailing's XML element and reads values out of it: the key as a Guid, whether any
 * attachment is referenced, and the Word document password, decrypted through the Rijndael helper.
 * Filename is not part of the XML; FileMailingRepository sets it to the path the mailing was read
 * from.
 */
using System;
using System.Xml.Linq;
using BrataNia.Client.Sync.Encryption;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// Represent on Mailing or sended email
    /// </summary>
    public class Mailing : BaseData<XElement>
    {
        /// <summary>
        /// A missing or blank MailingKey element gives Guid.Empty. A non-blank value that is not a
        /// valid Guid makes the Guid constructor throw a FormatException.
        /// </summary>
        public Guid MailingId
        {
            get
            {
                var mailingKey = Data.Element("MailingKey");
                if (mailingKey == null || string.IsNullOrWhiteSpace(mailingKey.Value))
                {
                    return Guid.Empty;
                }
                return new Guid(mailingKey.Value);
            }          
        }

        public bool Attachment
        {
            get { return HasAttachment(); }
        }

        /// <summary>
        /// Local file name in the Sync system
        /// </summary>
        public string Filename { get; set; }

        public Mailing(XElement data) : base(data)
        {
        }

        /// <summary>
        /// True when either element has non-whitespace text. EMailFileAttachment is checked first,
        /// and EMailDocumentID is read only when the first check fails.
        /// </summary>
        private bool HasAttachment()
        {
            var emailFileAttachment = Data.Element("EMailFileAttachment");
            if (emailFileAttachment != null && !string.IsNullOrWhiteSpace(emailFileAttachment.Value))
            {
                return true;
            }

            var emailDocumentId = Data.Element("EMailDocumentID");
            return (emailDocumentId != null && !string.IsNullOrWhiteSpace(emailDocumentId.Value));
        }

        /// <summary>
        /// Throws when Data was never set. Returns null when there is no WordDocPassword element;
        /// otherwise it decrypts the element's text.
        /// </summary>
        public string GetPassword()
        {
            if (Data == null)
            {
                throw new ApplicationException("did not initialize data for Mailing object");
            }
            var passwordElement = Data.Element("WordDocPassword");
            if (passwordElement == null)
            {
                return null;
            }
            return Rijndael.Decrypt(passwordElement.Value);
        }
    }
}
