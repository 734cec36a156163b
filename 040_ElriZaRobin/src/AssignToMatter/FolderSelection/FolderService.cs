/*
 * Supplies matter folder lists through a caching wrapper around the located folder list service,
 * using the context's auth token. It also keeps each matter's default folder id in the shared
 * context's DefaultFolders map. GetDefaultFolder turns the stored id into a readable path by
 * searching the folder tree, always starting with "/Home".
 */
using ElriZa.Services;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.DI;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

namespace ElriZa.Robin.AssignToMatter.FolderSelection
{
    public class FolderService : IFolderService
    {
        private const string DefaultFolderPath = "/Home";
        private const string DefaultFolderId = "0";
        private readonly IContext _context;
        private readonly IMatterFolderListService _cachedMatterFolderListService;
        public FolderService(IContext context)
        {
            _context = context;
            var referencedMatterFolderListService = ServiceLocator.Resolve<IMatterFolderListService>();
            _cachedMatterFolderListService = new CachedMatterFolderListService(referencedMatterFolderListService);
        }

        public async Task<string> GetDefaultFolder(MatterInfo matterInfo)
        {
            if (matterInfo != null)
            {
                // The first lookup for a matter stores the root id "0". Unless a listed folder
                // also has that id, the path then resolves to just "/Home".
                if(!_context.DefaultFolders.ContainsKey(matterInfo.MatterId))
                {
                    _context.DefaultFolders.Add(matterInfo.MatterId, DefaultFolderId);
                }
                var folders = await _cachedMatterFolderListService.GetMatterFolderList(matterInfo.MatterId, _context.AuthToken);
                if (folders != null)
                {
                    return GetFolderPath(folders, _context.DefaultFolders[matterInfo.MatterId]);
                }
            }
            // A null matter, or a null folder list, falls back to "/Home".
            return DefaultFolderPath;
        }

        /// <summary>
        /// Replaces any stored folder for the matter instead of adding a second entry.
        /// </summary>
        public void UpdateDefaultFolders(string matterId, string folderId)
        {
            if (_context.DefaultFolders.ContainsKey(matterId))
            {
                _context.DefaultFolders[matterId] = folderId;
                return;
            }
            _context.DefaultFolders.Add(matterId, folderId);
        }

        public async Task<List<MatterFolderInfo>> GetMatterFolderList(string matterId)
        {
            return await _cachedMatterFolderListService.GetMatterFolderList(matterId, _context.AuthToken);
        }

        /// <summary>
        /// Example: Letters(5) &gt; Sent(9) with id "9". The stack gets Sent then Letters pushed
        /// and pops Letters then Sent, giving "/Home/Letters/Sent". An unknown id leaves the stack
        /// empty and returns "/Home".
        /// </summary>
        private string GetFolderPath(IList<MatterFolderInfo> matterFolders, string folderId)
        {
            var pathStack = new Stack<string>();
            CreatePathStack(matterFolders, folderId, pathStack);
            StringBuilder foldersPath = new StringBuilder(DefaultFolderPath);
            while (pathStack.Count > 0)
            {
                foldersPath.Append($"/{pathStack.Pop()}");
            }
            return foldersPath.ToString();
        }

        /// <summary>
        /// Depth-first search that returns true once the id is found. Names are pushed while the
        /// search unwinds, so the matched name sits at the bottom and the top-level name on top.
        /// </summary>
        private bool CreatePathStack(IList<MatterFolderInfo> matterFolders, string folderId, Stack<string> pathStack)
        {
            foreach (var matterFolder in matterFolders)
            {
                if (matterFolder.FolderId == folderId)
                {
                    pathStack.Push(matterFolder.FolderName);
                    return true;
                }
                if (matterFolder.Folders?.Count > 0 && CreatePathStack(matterFolder.Folders, folderId, pathStack))
                {
                    pathStack.Push(matterFolder.FolderName);
                    return true;
                }
            }
            return false;
        }
    }
}
