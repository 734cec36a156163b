/*
 * Builds a CC value string asynchronously from a list of card infos plus document info.
 */
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
    public interface ICCService
    {
        Task<string> GetCCValues(List<CardInfo> personInfos, ITalveRexumentInfo documentInfo);
    }
}
