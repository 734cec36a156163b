/*
 * Fetches a matter's folder list asynchronously from a matter id and a token.
 */
using ElriZa.Services.Contracts.Model;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface IMatterFolderListService
	{
		Task<List<MatterFolderInfo>> GetMatterFolderList(string matterId, string leapToken);
	}
}
