/*
 * Async content gateway contract, each call taking an access token: fetch a precedent's info, its
 * children, a matter type's children, or the info for one precedent version.
 */
using ElriZa.Content.DTOs;
using System.Net.Http;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public interface IContentGatewayApiService
    {
        Task<ContentGatewayPrecedentInfo> GetPrecedentInfo(string accessToken, string precedentId);
        Task<ContentGatewayPrecedentInfo[]> GetPrecedentChildren(string accessToken, string precedentId);
        Task<ContentGatewayPrecedentInfo[]> GetMatterTypeChildren(string accessToken, string matterTypeId);
        Task<ContentGatewayPrecedentVersionInfo> GetPrecedentVersionInfo(string accessToken, string precedentId, string versionId);
    }
}
