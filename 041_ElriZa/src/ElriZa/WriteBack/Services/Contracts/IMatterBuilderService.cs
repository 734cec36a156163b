/*
 * Declares one async operation that sets up a matter from a card, options and a matter type,
 * returning a string.
 */
using ElriZa.Core.Models;
using ElriZa.WriteBack.DTOs;
using Newtonsoft.Json.Linq;
using System.Threading.Tasks;

namespace ElriZa.WriteBack.Services.Contracts
{
	public interface IMatterBuilderService
	{
		Task<string> InitialisingMatter(IUserInfo userInfo, string sessionId, JObject card, JObject options, string matterTypeId);
	}
}
