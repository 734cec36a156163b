/*
 * Folder lookups for a matter: reading its default folder, storing a new default folder and
 * listing the matter's folders.
 */
using ElriZa.Services.Contracts.Model;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Robin.AssignToMatter.FolderSelection
{
    public interface IFolderService
    {
        Task<string> GetDefaultFolder(MatterInfo matterInfo);
        void UpdateDefaultFolders(string matterId, string folderId);
        Task<List<MatterFolderInfo>> GetMatterFolderList(string matterId);
    }
}
