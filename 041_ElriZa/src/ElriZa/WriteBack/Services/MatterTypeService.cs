/*
 * Passes a matter type request straight through to the injected API service and returns its result
 * unchanged; the catch rethrows with `throw;`, so callers see the original exception and stack
 * trace.
 */
using ElriZa.WriteBack.DTOs;
using ElriZa.WriteBack.Services.Contracts;
using System;
using System.Threading.Tasks;

namespace ElriZa.WriteBack.Services
{
    public class MatterTypeService : IMatterTypeService
    {
        private readonly IRenraRiaApiService _renraRiaApiService;

        public MatterTypeService(IRenraRiaApiService renraRiaApiService)
        {
            _renraRiaApiService = renraRiaApiService;
        }

        public async Task<MatterTypeDTO> GetMatterType(string accessToken, string matterTypeId)
        {
            try
            {
                return await _renraRiaApiService.GetMatterType(accessToken, matterTypeId);
            }
            catch (Exception e)
            {
                throw;
            }
        }
    }
}
