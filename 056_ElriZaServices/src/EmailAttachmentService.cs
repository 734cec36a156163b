/*
 * For each Outlook mail item in a request, lists the attachments to show as separate files, with
 * their index and display name, and groups them by email. HTML and rich-text emails go through
 * GetNonEmbeddedAttachments. It reads one MAPI property per attachment through HasPropertyValue
 * and drops attachments where that property has a given value. Plain-text and unspecified formats
 * keep every attachment. Emails with no remaining attachments are left out of the result.
 */
namespace ElriZa.Services
{
    using ElriZa.Services.Contracts;
    using ElriZa.Services.Contracts.Model;
    using Microsoft.Office.Interop.Outlook;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;

    public class EmailAttachmentService : IEmailAttachmentService
    {
        public async Task<List<EmailAttachmentInfo>> GetEmailAttachmentList(IEmailAttachmentRequest request)
        {
            // Only EmailAttachmentRequest is supported: with any other request type the cast gives
            // null, and reading MailtItems then throws.
            var emailAttachmentRequest = request as EmailAttachmentRequest;

            var infoList = new List<EmailAttachmentInfo>();

            // The foreach casts each entry to MailItem, so the collection must hold only mail
            // items.
            foreach (MailItem currentEmail in emailAttachmentRequest.MailtItems)
            {
                List<EmailAttachmentDetails> attachmentList;
                var emailBodyFormat = currentEmail.BodyFormat;

                // 2   olFormatHTML An HTML body.
                // 1   olFormatPlain Plain-text body.
                // 0   olFormatUnspecified No body format has been specified.
                // 3   olFormatRichText Rich-text body.
                switch (emailBodyFormat)
                {
                    case OlBodyFormat.olFormatHTML:
                        // 3714 0003 PR_ATTACH_FLAGS
                        // 4 = metaTag... used for embedded images
                        attachmentList = GetNonEmbeddedAttachments(currentEmail,
                            "http://schemas.microsoft.com/mapi/proptag/0x37140003",
                            4);
                        break;
                    // Rich-text emails are checked on a different property, and attachments whose
                    // value is 6 are excluded.
                    case OlBodyFormat.olFormatRichText:
                        attachmentList = GetNonEmbeddedAttachments(currentEmail,
                            "http://schemas.microsoft.com/mapi/proptag/0x37050003",
                            6);
                        break;
                    // Unspecified formats are handled the same way as plain text.
                    default:
                        //// Plain Text...
                        attachmentList = currentEmail.Attachments
                                         .Cast<object>()
                                     .Select(a => a as Attachment)
                    .Select(a => CreateEmailAttachmentInfo(a)).ToList();
                        break;
                }

                if (attachmentList != null && attachmentList.Count > 0)
                {
                    infoList.Add(new EmailAttachmentInfo()
                    {
                        EmailId = currentEmail.EntryID,
                        EmailSubject = currentEmail.Subject,
                        EmailAttachmentDetails = attachmentList
                    });
                }
            }

            // The method awaits nothing, so the returned task has already completed.
            return infoList;
        }

        /// <summary>
        /// GetProperty is called on every attachment and its result is cast to int; an
        /// attachment lacking the property is kept.
        /// </summary>
        private List<EmailAttachmentDetails> GetNonEmbeddedAttachments(MailItem currentEmail, string propertyNameToCheck, int valueToExclude)
        {
            return currentEmail.Attachments
                                     .Cast<object>()
                .Select(a => a as Attachment)
                .Where(thisAttachment => !HasPropertyValue(thisAttachment, propertyNameToCheck, valueToExclude))
                                       .Select(a => CreateEmailAttachmentInfo(a)).ToList();
        }

        private static bool HasPropertyValue(Attachment attachment, string propertyName, int value)
        {
            try
            {
                // GetProperty returns an object and the cast assumes an integer. Only COMException
                // is caught, so an exception from the cast reaches the caller.
                return (int)attachment.PropertyAccessor.GetProperty(propertyName) == value;
            }
            catch (System.Runtime.InteropServices.COMException)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns null for a null input, which happens when a collection item is not an
        /// Attachment. Such nulls stay in the lists and count toward the non-empty check.
        /// </summary>
        private EmailAttachmentDetails CreateEmailAttachmentInfo(Attachment attachment)
        {
            if (attachment != null)
            {
                return new EmailAttachmentDetails()
                {
                    AttachmentIndex = attachment.Index,
                    AttachmentName = attachment.DisplayName
                };
            }

            return null;
        }
    }
}
