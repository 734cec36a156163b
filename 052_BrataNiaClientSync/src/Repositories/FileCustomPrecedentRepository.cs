/*
 * Persists custom precedents as <guid>.xml files in the context's custom precedent folder. The
 * list of custom precedents is kept in two stores: CustomPrecedentList.xml in that folder, and a
 * SQLite table through SQLiteCustomPrecedentRepository. Each list write goes to SQLite first and
 * then to the XML file. FireChangeNotification writes one list entry into the list-update folder
 * and announces it on the communicator. The change queue in the Send subfolder returns the oldest
 * XML file, which is then removed or moved to Send\Poison.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using log4net;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    public class FileCustomPrecedentRepository : ICustomPrecedentRepository
    {
        private static string CustomPrecedentFolder {
            get { return ContextManager.CurrentContext.Storage.CustomPrecedentFolder; }
        }

        private const string ListFileName = "CustomPrecedentList.xml";
        private readonly ILog _log;

        /// <summary>
        /// This is the second store for the list. The list-saving methods call it before touching
        /// the XML file, so an exception here leaves the XML file unchanged.
        /// </summary>
        readonly ICustomPrecedentRepository _sqliteCustomPrecedentRepo = new SQLiteCustomPrecedentRepository();
        private readonly INordeDorCommunicator _nordeDorCommunicator;

        public FileCustomPrecedentRepository()
        {
            _log = LogManager.GetLogger("FileCustomPrecedentRepository");
            _nordeDorCommunicator = Helper.ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        public IRepository New()
        {
            return new FileCustomPrecedentRepository();
        }

        public void SaveCustomPrecedent(CustomPrecedent customPrecedent)
        {
            string file = Path.Combine(CustomPrecedentFolder, customPrecedent.CustomPrecedentGuid + ".xml");
            XmlFile.ExclusiveSave(customPrecedent.Data, file);
        }

        /// <summary>
        /// Reads the saved precedent file for the guid and passes the list entry built from it to
        /// SaveToList. If the file is missing, only an error is logged and the list is left
        /// unchanged.
        /// </summary>
        public void AddToList(Guid customPrecedentGuid)
        {
            string file = Path.Combine(CustomPrecedentFolder, customPrecedentGuid + ".xml");
            if (File.Exists(file)) {
                var customPrecedent = new CustomPrecedent(XmlFile.ExclusiveRead(file));
                SaveToList(customPrecedent.CreateListEntry());
            } else {
                LogManager.GetLogger("FileCustomPrecedentRepository").Error("custom precedent " + customPrecedentGuid + " not found.");
            }
        }

        /// <summary>
        /// The SQLite table is replaced with the given list, then the XML list file is overwritten
        /// by the list's own Save.
        /// </summary>
        public void SaveCustomPrecedentList(CustomPrecedentList customPrecedentList)
        {
             _sqliteCustomPrecedentRepo.SaveCustomPrecedentList(customPrecedentList);

            string file = Path.Combine(CustomPrecedentFolder, ListFileName);
            customPrecedentList.Save(file);
        }

        /// <summary>
        /// Creates the list file with an empty CustomPrecedents root and a timestamp attribute when
        /// it is absent. Any entry whose RecordId matches is removed, and the new data is appended
        /// at the end. The root is then stamped with the current UTC ticks and the file is saved.
        /// </summary>
        private void SaveToListXml(CustomPrecedentListEntry entry)
        {
            string file = Path.Combine(CustomPrecedentFolder, ListFileName);
            if (!File.Exists(file)) {
                XmlFile.ExclusiveSave(
                            new XElement("CustomPrecedents",
                                                new XAttribute(Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow())),
                            file);
            }
            XElement customPrecedentList = XmlFile.ExclusiveRead(file);
            XElement targetCustomPrecedent = customPrecedentList.Find("CustomPrecedent[RecordId='" + entry.CustomPrecedentId + "']");
            if (targetCustomPrecedent != null) {
                targetCustomPrecedent.Remove();
            }
            customPrecedentList.Add(entry.Data);
            customPrecedentList.SetAttr(Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(customPrecedentList, file);
        }




        /// <summary>
        /// This is the batch form of SaveToListXml: the file is read once, each entry replaces its
        /// match in turn, and the timestamp is set and the file saved once for the whole batch. An
        /// empty list still rewrites the file with a new timestamp.
        /// </summary>
        public void SaveToList(List<CustomPrecedentListEntry> entries)
        {
            
            _sqliteCustomPrecedentRepo.SaveToList(entries);

            string file = Path.Combine(CustomPrecedentFolder, ListFileName);
            if (!File.Exists(file))
            {
                XmlFile.ExclusiveSave(
                            new XElement("CustomPrecedents",
                                                new XAttribute(Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow())),
                            file);
            }
            XElement customPrecedentList = XmlFile.ExclusiveRead(file);
            foreach (var entry in entries)
            {
                XElement targetCustomPrecedent = customPrecedentList.Find("CustomPrecedent[RecordId='" + entry.CustomPrecedentId + "']");

                if (targetCustomPrecedent != null)
                {
                    targetCustomPrecedent.Remove();
                }
                customPrecedentList.Add(entry.Data);
            }
            customPrecedentList.SetAttr(Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(customPrecedentList, file);
            
        }

        public void SaveToList(CustomPrecedentListEntry entry)
        {
            //save to sqlite data
            _sqliteCustomPrecedentRepo.SaveToList(entry);

            //Save to XML
            SaveToListXml(entry);
        }

        public void FireChangeNotification(CustomPrecedentListEntry entry)
        {
            // The file name combines local-time ticks, the entry id and a _T suffix; ticks
            // 638000000000000000 and id 42 give 638000000000000000_42_T.xml. The message is queued
            // only if the write succeeds.
            long timestamp = DateTime.Now.Ticks;
            string file = Path.Combine(ContextManager.CurrentContext.Storage.ListUpdateFolder, timestamp + "_" + entry.CustomPrecedentId + "_T.xml");
            if (XmlFile.ExclusiveSave(entry.Data, file)) {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage() {
                    Action = LeapMessages.Action.FileChange,
                    FilePaths = new List<string>() { file }
                });
            }
        }

        private static string SendFolder {
            get {
                return Path.Combine(CustomPrecedentFolder, "Send");
            }
        }

        public CustomPrecedent GetFromChangeQueue()
        {
            if (!Directory.Exists(SendFolder))
            {
                return null;
            }
            string file = null;
            try {
                var dirInfo = new DirectoryInfo(Path.Combine(CustomPrecedentFolder, "Send"));
                var firstInfo = (from f in dirInfo.GetFiles("*.xml")
                                 orderby f.CreationTime
                                 select f).FirstOrDefault();
                if (firstInfo == null)
                    return null;
                string fileName = Path.GetFileNameWithoutExtension(firstInfo.FullName);
                // Blank or 0 names are poisoned and the next oldest file is tried by recursion. A
                // parse failure poisons the file being read and returns null.
                if (string.IsNullOrWhiteSpace(fileName) || fileName == "0")
                {
                    SaveToPoison(firstInfo.FullName);
                    return GetFromChangeQueue(); // test next candidate
                }
                file = firstInfo.FullName;
                return new CustomPrecedent(XmlFile.ExclusiveRead(firstInfo.FullName)) { FileName = file };
            } catch (XmlException xmlException) {
                _log.Error(xmlException);
                SaveToPoison(file);
            }
            return null;
        }

        public void RemoveFromChangeQueue(CustomPrecedent customPrecedent)
        {
            // Only the file name is kept and re-rooted in Send. The read-only flag is cleared so
            // the deletion is not refused.
            string file = Path.GetFileName(customPrecedent.FileName);
            if (file == null) {
                _log.Error("cannot resolve file name for custom precedent " + customPrecedent.CustomPrecedentGuid);
                return;
            }
            string destFile = Path.Combine(SendFolder, file);
            var fileInfo = new FileInfo(destFile);
            if (fileInfo.IsReadOnly)
                fileInfo.IsReadOnly = false;
            FileHelper.TryDelete(destFile);
            
        }

        public void MoveToPoisonQueue(Guid customPrecedentId)
        {
            SaveToPoison(Path.Combine(SendFolder, customPrecedentId + ".xml"));
        }

        /// <summary>
        /// Deletes any same-named file in Send\Poison first, because File.Move will not overwrite.
        /// </summary>
        private static void SaveToPoison(string file)
        {
            var poisonFolder = Path.Combine(SendFolder, "Poison");
            if (!Directory.Exists(poisonFolder)) {
                Directory.CreateDirectory(poisonFolder);
            }
            var fileName = Path.GetFileName(file);
            if (fileName == null)
            {
                return;
            }
            var destFile = Path.Combine(poisonFolder, fileName);
            if (File.Exists(destFile))
            {
                File.Delete(destFile);
            }
            File.Move(file, destFile);
        }
    }
}
