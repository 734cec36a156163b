/*
 * Stores staff records and the staff list as XML files under the current context's staff folder.
 * List changes are also mirrored into a SQLite staff repository, and each successful file write
 * can enqueue a file-change message naming the written path. A "Send" subfolder acts as a change
 * queue: GetFromChangeQueue returns the oldest XML file there as a Staff, and the caller then
 * either removes it by staff id or moves it to a "Poison" subfolder. Files with an empty name, or
 * XML that fails to parse, are moved to Poison automatically.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using log4net;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using Action = BrataNia.Client.Sync.LeapMessages.Action;

namespace BrataNia.Client.Sync.Repositories
{
    public class FileStaffRepository : IStaffRepository
    {
        /// <summary>
        /// In the list-saving methods the SQLite repository is written before the XML file, so the
        /// database changes even when the file save then returns false.
        /// </summary>
        private readonly IStaffRepository _sqliteStaffRepo = new SQLiteStaffRepository();
        private readonly ILog _log;
        private readonly INordeDorCommunicator _nordeDorCommunicator;

        /// <summary>
        /// Resolved on every access, so the folder follows whichever context is current at call
        /// time, not at construction.
        /// </summary>
        private static string StaffFolder => ContextManager.CurrentContext.Storage.StaffFolder;
        
        /// <summary>
        /// The new instance uses the parameterless constructor, so it gets its own logger and
        /// resolves the communicator again from the object builder.
        /// </summary>
        public IRepository New()
        {
            return new FileStaffRepository();
        }

        public FileStaffRepository()
        {
            _log = LogManager.GetLogger("FileStaffRepository");
            _nordeDorCommunicator = ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        public void Save(Staff staff, bool notifyNordeDor = true)
        {
            Arguments.EnsureNotNull(staff, nameof(staff));
            // The file is named by the staff key, e.g. key "abc" gives StaffFolder/abc.xml, so
            // saving another Staff with the same key overwrites that file.
            var file = Path.Combine(StaffFolder, staff.GetKey() + ".xml");
            // ExclusiveSave always runs; the message is enqueued only when it returns true and
            // notifyNordeDor is set, so passing false writes the file silently.
            if (staff.Data.ExclusiveSave(file) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = new List<string> {file}
                });
            }
        }

        public void SaveStaffList(StaffList staffList, bool notifyNordeDor = true)
        {
            Arguments.EnsureNotNull(staffList, nameof(staffList));

            // The caller's notify flag is not passed on; the SQLite repository's SaveStaffList
            // ignores the flag in any case.
            _sqliteStaffRepo.SaveStaffList(staffList, true);

            var fileName = Path.Combine(StaffFolder, "StaffList.xml");
            if (staffList.Save(fileName) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = new List<string> {fileName}
                });
            }
        }
        
        /// <summary>
        /// Adds or replaces the staff list entry in the SQLite store and in the staff list file.
        /// </summary>
        public void SaveStaffListEntry(StaffListEntry staffEntry)
        {
            _sqliteStaffRepo.SaveStaffListEntry(staffEntry);
            
            var fileName = Path.Combine(StaffFolder, "StaffList.xml");
            // The existing file is read so that other entries survive; only the matching entry is
            // added or replaced. Unlike SaveStaffList there is no notify flag, so a successful
            // save always enqueues a message.
            var el = XmlFile.ExclusiveRead(fileName);
            var staffList = new StaffList(el);
            staffList.AddOrReplace(staffEntry);
            if (staffList.Save(fileName))
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = new List<string> { fileName }
                });
            }
        }

        public Staff GetFromChangeQueue()
        {
            // Creating the folder first means an empty queue returns null instead of failing when
            // the files are listed.
            if (!Directory.Exists(SendFolder))
                Directory.CreateDirectory(SendFolder);

            string file = null;
            try
            {
                var dir = new DirectoryInfo(SendFolder);
                // Sorting by creation time makes the queue first-in, first-out.
                var list = dir.GetFiles("*.xml").OrderBy(f => f.CreationTime);
                var fileInfo = list.FirstOrDefault();
                if (fileInfo == null) return null;

                // Clears the read-only flag so the later delete or move to Poison can succeed.
                if (fileInfo.IsReadOnly)
                    fileInfo.IsReadOnly = false;
                file = fileInfo.FullName;

                // A file named just ".xml" has an empty base name. It is moved to Poison and the
                // method calls itself again to try the next file. Each call removes one such file,
                // so the recursion ends.
                if (string.IsNullOrWhiteSpace(Path.GetFileNameWithoutExtension(file)))
                {
                    SaveToPoison(file);
                    return GetFromChangeQueue();
                }

                // The file stays in the queue. Unless the caller then calls RemoveFromChangeQueue
                // or MoveToPoisonQueue, the next call returns the same file again.
                return new Staff(XmlFile.ExclusiveRead(fileInfo.FullName));
            }
            catch (XmlException ex)
            {
                // Only XML parse errors are handled here: the file goes to Poison and null is
                // returned, the same result as an empty queue. Other exceptions propagate.
                _log.Error(ex);
                SaveToPoison(file);
            }
            return null;
        }

        public void RemoveFromChangeQueue(Guid staffId)
        {
            // Queue files are expected to be named by staff id, so the Guid's default string form
            // plus ".xml" locates the file.
            FileHelper.TryDelete(Path.Combine(SendFolder, staffId + ".xml"));
        }

        public void MoveToPoisonQueue(Guid staffId)
        {
            SaveToPoison(Path.Combine(SendFolder, staffId + ".xml"));
        }

        private static void SaveToPoison(string file)
        {
            var fileName = Path.GetFileName(file);
            if (fileName == null)
                return;

            var subFolder = Path.Combine(SendFolder, "Poison");
            if (!Directory.Exists(subFolder))
                Directory.CreateDirectory(subFolder);

            var newFile = Path.Combine(subFolder, fileName);
            // A file with the same name already in Poison is deleted first, so File.Move does not
            // fail and the most recent copy replaces the older one.
            if (File.Exists(newFile)) File.Delete(newFile);
            File.Move(file, newFile);
        }

        private static string SendFolder => Path.Combine(ContextManager.CurrentContext.Storage.StaffFolder, "Send");
    }
}
