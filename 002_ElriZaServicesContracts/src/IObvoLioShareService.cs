/*
 * Rewrites an HTML email body around placeholder links by adding links from requests, processing
 * them for a matter's share recipients, or removing them by id, with each call returning the new
 * HTML asynchronously. GetWhatIsObvolioLink is the only synchronous member.
 */
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
    public interface IObvoLioShareService
    {
        Task<string> AddPlaceHolderLinksToBody(string htmlBody, List<ObvolioPlaceholderLink> linkRequests, string firmId, bool includingSharedDocuments, string leapToken);
        Task<string> ProcessPlaceHolderLinksAsync(string htmlBody, string matterId, List<ObvoLioRecipient> shareRecipients, string leapToken);
        Task<string> RemovePlaceholderLinksFromBody(string htmlBody, List<string> idsToRemove, string firmId, bool includingSharedDocuments, string leapToken);
        string GetWhatIsObvolioLink();
    }
}
