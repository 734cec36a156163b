using Microsoft.Office.Interop.Outlook;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts
{
    /// <summary>
    /// The e-mails whose attachments are listed; the property name is spelled as its users spell it.
    /// </summary>
    public interface IEmailAttachmentRequest
    {
        IList<MailItem> MailtItems { get; set; }
    }
}
