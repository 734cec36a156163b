/*
 * Async API contract for precedent usage records in a firm: list them all, get one by precedent
 * id, or create one for a user.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public interface IPrecedentUsageApiService
    {
        Task<List<PrecedentUsage>> ListFirmPrecedentsUsage(string accessToken, string firmId);
        Task<PrecedentUsage> GetPrecedentUsage(string accessToken, string firmId, string precedentId);
        Task<PrecedentUsage> CreatePrecedentUsage(string accessToken, string firmId, string userId, PrecedentUsage precedentUsage);
    }
}
