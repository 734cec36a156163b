/*
 * Contract for content gateway lookups: a precedent, one of its document versions, its child
 * precedents, or a matter type's precedents, each called with an access token.
 */
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public interface IContentGatewayApiService
    {
        Task<ContentGatewayPrecedentInfo> GetPrecedentInfo(string accessToken, string precedentId);

        Task<ContentGatewayPrecedentVersionInfo> GetPrecedentVersionInfo(string accessToken, string precedentId, string versionId);


        Task<ContentGatewayPrecedentInfo[]> GetPrecedentChildren(string accessToken, string precedentId);
        Task<ContentGatewayPrecedentInfo[]> GetMatterTypeChildren(string accessToken, string matterTypeId);
    }
}
