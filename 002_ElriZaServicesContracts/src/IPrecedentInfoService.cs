/*
 * Reads precedent folders, precedent and version details, folder children and top-level matter
 * types asynchronously, and every call takes an access token. The folder, children and top-level
 * calls also filter by a state string.
 */
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface IPrecedentInfoService
	{
		Task<Folder> GetFolder(string accessToken, string id, bool includeParentFolders, string state, string matterTypeId = null);

		Task<PrecedentInfo> GetPrecedentInfo(string accessToken, string id);

		Task<PrecedentVersionInfo> GetPrecedentVersionInfo(string accessToken, string precedentId, string versionId);

		Task<PrecedentInfo[]> GetFolderChildren(string accessToken, Folder folder, string state, bool clausePrecdentOnly);

		Task<PrecedentInfo[]> GetTopLevelMatterTypes(string accessToken, string state);
	}
}
