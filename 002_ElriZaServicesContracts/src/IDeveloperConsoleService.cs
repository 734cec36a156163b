/*
 * Asynchronously resolves whitelisted Office app ids, plus two app ids that are each chosen by an
 * isLive flag.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
    public interface IDeveloperConsoleService
    {
        Task<List<string>> GetWhitelistedOfficeAppIds();

        Task<string> GetCortoMatterAIAppId(bool isLive);

        Task<string> GetNightwingAppId(bool isLive);
    }
}
