/*
 * Asynchronously lists email attachment info for the criteria carried by an
 * IEmailAttachmentRequest.
 */
using ElriZa.Services.Contracts.Model;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
    public interface IEmailAttachmentService
    {
        Task<List<EmailAttachmentInfo>> GetEmailAttachmentList(IEmailAttachmentRequest request);
    }
}
