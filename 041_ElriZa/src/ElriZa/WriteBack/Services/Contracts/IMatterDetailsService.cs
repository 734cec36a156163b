/*
 * Declares the matter-level operations for a user: saving or removing a matter card, saving a
 * matter context, and reading a card as a JObject. Each operation takes the matching request DTO
 * or ids.
 */
using DocumentBuilder.Services;
using ElriZa.Content.Models;
using ElriZa.Core.Models;
using ElriZa.WriteBack.DTOs;
using Newtonsoft.Json.Linq;
using System.Threading.Tasks;

namespace ElriZa.WriteBack.Services.Contracts
{
    public interface IMatterDetailsService
    {
        Task<ZalraRo> SaveMatterCard(IUserInfo userInfo, SaveMatterCardRequest saveRequest);

        Task<bool> RemoveMatterCard(IUserInfo userInfo, RemoveMatterCardRequest saveRequest);

        /// <summary>
        /// The IsNewMatter flag in the request marks whether a new matter is being saved.
        /// </summary>
        Task<string> SaveMatter(IUserInfo userInfo, SaveMatterContextRequest request);

        Task<JObject> GetCard(IUserInfo userInfo, string sessionId, string cardId);
    }
}
