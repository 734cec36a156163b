/*
 * Writes, reads and deletes BillableAttachment files; reading and deleting take a path, while
 * writing takes only the attachment.
 */
using ElriZa.Services.Contracts.Models;

namespace ElriZa.Services.Contracts
{
    public interface IBillableAttachmentsService
    {
        void WriteBillableAttachmentFile(BillableAttachment billableAttachment);
        BillableAttachment ReadBillableAttachmentFile(string filePath);
        void DeleteBillableAttachmentFile(string filePath);
    }
}
