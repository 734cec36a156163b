/*
 * Fetches a matter's folder tree from the docs API and returns it with every level sorted by
 * folder name, ascending, using the default string comparer. A null result from the API is
 * returned as null.
 */
namespace ElriZa.Services
{
    using ElriZa.Services.Contracts;
    using ElriZa.Services.Logging;
    using ElriZa.Services.Contracts.Model;
    using ElriZa.Services.Utils;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net.Http;
    using System.Threading.Tasks;

    public class MatterFolderListService : IMatterFolderListService
    {
        private readonly IDocsApiService _docsApiService;

        public MatterFolderListService(
            IDocsApiService docsApiService)
        {
            _docsApiService = docsApiService;
        }

        public async Task<List<MatterFolderInfo>> GetMatterFolderList(string matterId, string leapToken)
        {
            List<MatterFolderInfo> folders = await _docsApiService.GetMatterFolders(matterId, leapToken);

            if (folders != null)
            {
                folders = SortMatterFolders(folders);
            }

            return folders;
        }

        private List<MatterFolderInfo> SortMatterFolders(IList<MatterFolderInfo> folders)
        {
            // OrderBy is stable, so folders with equal names keep the API's order. For example,
            // "Wills", "Accounts" becomes "Accounts", "Wills".
            folders = folders.OrderBy(f => f.FolderName).ToList();

            foreach (MatterFolderInfo folder in folders)
            {
                if (folder.Folders != null)
                {
                    // Each folder's Folders property is replaced with a new sorted list, so the
                    // folder objects from the API are changed in place.
                    folder.Folders = SortMatterFolders(folder.Folders);
                }
            }

            return folders.ToList();
        }
    }
}
