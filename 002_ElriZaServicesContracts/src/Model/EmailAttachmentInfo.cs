/*
 * Groups an email's id and subject with one detail entry per attachment: index, id and name. The
 * detail list is null until assigned.
 */
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Model
{
    public class EmailAttachmentInfo
    {
        public string EmailId { get; set; }
        public string EmailSubject { get; set; }
        public List<EmailAttachmentDetails> EmailAttachmentDetails { get; set; }
    }

    public class EmailAttachmentDetails
    {
        public int AttachmentIndex { get; set; }
        public string AttachmentId { get; set; }
        public string AttachmentName { get; set; }
    }
}
