/*
 * Async calls to the integrator API, each taking the access token as its last argument: posting a
 * share of a matter's documents to recipients with an access type and convert option, fetching a
 * firm's white-label settings, and listing the valid file types.
 */
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
    public interface IObvoLioIntegratorApiService
    {
        Task<ObvoLioShareV2Response> PostShareMessageV2Async(string matterId, List<string> documentIds, List<ObvoLioRecipient> shareRecipients, ObvoLioDocumentAccessType accessType, string convertOption, string accessToken);
        Task<ObvoLioWhiteLabel> GetWhiteLabelSettingsAsync(string firmId, string accessToken);
        Task<List<string>> GetValidFileTypesAsync(string accessToken);
    }
}
