/*
 * Fetches matters for a staff id asynchronously. The token and search query default to empty
 * strings, and includeArchived defaults to false.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ElriZa.Services.Contracts.Model;

namespace ElriZa.Services.Contracts
{
	public interface IMatterListService
	{
		Task<List<MatterInfo>> GetMatterList(string staffId, string accessToken = "", string searchQuery = "", bool includeArchived = false);
	}
}
