/*
 * Holds a settable list of Outlook mail items behind IEmailAttachmentRequest.
 */
using ElriZa.Services.Contracts;
using Microsoft.Office.Interop.Outlook;
using System.Collections.Generic;

namespace ElriZa.Services
{ 
    public class EmailAttachmentRequest : IEmailAttachmentRequest
    {
        public IList<MailItem> MailtItems { get; set; }
    }
}
