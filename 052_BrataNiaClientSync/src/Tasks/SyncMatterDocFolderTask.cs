/*
 * Syncs matter document folder definitions from *_Folders.xml files in the matter Send folder.
 * GetNext picks the oldest-created matching file that has not been written to for at least a
 * minute, and loads it into a MatterDocFolder that remembers its path. TrySync passes that object
 * to the data service. On success the file is deleted. On failure it is copied into a Poison
 * subfolder of Send and the original is deleted, so the file is not picked up again.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Services;
using BrataNia.Common.Utils;

namespace BrataNia.Client.Sync.Tasks
{
    internal class SyncMatterDocFolderTask : AbstractSyncTask<XElement>
    {
        private readonly string _matterFolder;
        private readonly ISyncDataService _dataService;
        /// <summary>
        /// Used with IsMatch and unanchored, so any name containing _Folders.xml matches, for
        /// example M123_Folders.xml. The escaped dot matches a literal dot.
        /// </summary>
        private const string FolderFileNamePattern = ".*_Folders\\.xml";

        public SyncMatterDocFolderTask() : this(null, null)
        {
        }

        public SyncMatterDocFolderTask(string matterFolder, ISyncDataService dataService) : base("SyncMatterDocFolderTask")
        {
            _matterFolder = matterFolder;
            // A null data service gets a new SyncDataService here rather than one from the object
            // builder.
            _dataService = dataService ?? new SyncDataService();
        }

        protected override BaseData<XElement> GetNext()
        {
            var dir = new DirectoryInfo(SendFolder);
            // Files written within the last minute are skipped because they may still be changing.
            // Example: a file last written 30 seconds ago is passed over until a later call.
            // Ordering by CreationTime sends the oldest file first.
            var file = dir.GetFiles("*.xml")
                          .Where(f => Regex.IsMatch(f.Name, FolderFileNamePattern) && f.LastWriteTimeUtc < DateTime.UtcNow.AddMinutes(-1))
                          .OrderBy(f => f.CreationTime)
                          .FirstOrDefault();
            if (file != null)
            {
                // SetFileName records the full path so that OnSuccess and OnFailure can delete or
                // poison the same file.
                return new MatterDocFolder(XElement.Load(file.FullName)).SetFileName(file.FullName);
            }
            return null;
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            // Items that are not a MatterDocFolder are ignored and no file is touched.
            var docFolder = data as MatterDocFolder;
            if (docFolder == null)
                return;

            FileHelper.TryDeleteOnce(docFolder.GetFileName());
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var docFolder = data as MatterDocFolder;
            if (docFolder == null)
                return;

            // The Poison subfolder is created on first use inside the Send folder. GetNext lists
            // only the top level of Send, so poisoned files are not picked up again.
            var poisonFolder = Path.Combine(SendFolder, "Poison");
            if (!Directory.Exists(poisonFolder))
                Directory.CreateDirectory(poisonFolder);
            var filename = Path.GetFileName(docFolder.GetFileName());
            if (filename == null)
                return;
            var poisonFileName = Path.Combine(poisonFolder, filename);
            // File.Copy with overwrite replaces a poison file of that name if one already exists,
            // and the source is then deleted.
            File.Copy(docFolder.GetFileName(), poisonFileName, true);
            FileHelper.TryDeleteOnce(docFolder.GetFileName());
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            var docFolder = data as MatterDocFolder;
            _dataService.SyncMatterDocFolder(docFolder);
        }

        /// <summary>
        /// SendFolder and MatterFolder are recomputed on each access, so with no folder given they
        /// follow the current context's MatterFolder.
        /// </summary>
        private string SendFolder => Path.Combine(MatterFolder, "Send");
        private string MatterFolder => _matterFolder ?? ContextManager.CurrentContext.Storage.MatterFolder;
    }
}
