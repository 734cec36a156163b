/*
 * Keeps local precedent changes as XML files in a data folder and runs a folder-based send queue
 * for them. A change's full XML is saved as "<BasePrecedentId>.xml", and a summary entry goes into
 * the shared "LocalList.xml". The AddToList overloads first forward changes to an SQLite
 * repository, then update the XML list. Queued changes are read one at a time from the "Send"
 * subfolder, oldest first. Files that cannot be used are moved into "Send/Poison", and handled
 * files are deleted by name.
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
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    public class FSLocalPrecedentChangeRepository : ILocalPrecedentChangeRepository
    {
        private readonly string _dataFileFolder;
        private readonly ILog _log;
        const string ListFileName = "LocalList.xml";
        private readonly INordeDorCommunicator _nordeDorCommunicator;
        /// <summary>
        /// Holds a second copy of the list entries, kept in SQLite, which both AddToList overloads
        /// update before the XML file.
        /// </summary>
        private readonly ILocalPrecedentChangeRepository _sqliteLocalPrecedentChangeRepo = new SQLiteLocalPrecedentChangeRepository();

        public FSLocalPrecedentChangeRepository() : this(null, null)
        {
        }

        /// <summary>
        /// Both arguments are optional. A null folder is resolved from the current context each
        /// time DataFileFolder is read, and a null communicator is taken from the object builder
        /// here, once.
        /// </summary>
        public FSLocalPrecedentChangeRepository(string dataFileFolder, INordeDorCommunicator nordeDorCommunicator)
        {
            _dataFileFolder = dataFileFolder;
            _log = LogManager.GetLogger(@"FSLocalPrefsRepository");
            _nordeDorCommunicator = nordeDorCommunicator ?? ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        public void Save(LocalPrecedentChange localPrecedentChange)
        {
            // The file name comes from BasePrecedentId, so saving again for the same base id
            // overwrites the earlier change.
            string localFile = Path.Combine(DataFileFolder, localPrecedentChange.BasePrecedentId + ".xml");
            XmlFile.ExclusiveSave(localPrecedentChange.LocalPrecedentChangeXml, localFile);
        }

        /// <summary>
        /// Inserts or replaces one entry in LocalList.xml, creating the file if needed. Any entry
        /// with the same BasePrecedentId is removed before the new one is appended, so the list
        /// holds at most one entry per base id. For example, BasePrecedentId "abc" builds the
        /// selector Local[BasePrecedentId="abc"].
        /// </summary>
        private void AddToListXml(LocalPrecedentChange localPrecedentChange)
        {
            var fileName = Path.Combine(DataFileFolder, ListFileName);
            if (!File.Exists(fileName))
            {
                // create new 
                new XElement("LocalList", new XAttribute("created", DateTime.Now.ToString("yyyy-MM-dd")))
                    .Save(fileName);
            }

            var localList = XmlFile.ExclusiveRead(fileName);

            var exist = string.Format("Local[BasePrecedentId=\"{0}\"]", localPrecedentChange.BasePrecedentId);
            // rewind, remove the existing one first
            var existRecord = XmlHelper.Find(localList, exist);
            if (existRecord != null)
            {
                existRecord.Remove();
            } 
            // add
            localList.Add(localPrecedentChange.ToListEntry());
            // save timestamp
            XmlHelper.SetAttr(localList, Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(localList, fileName);
        }

        /// <summary>
        /// Batch form of AddToListXml that reads and saves the list file once for the whole batch.
        /// If the batch has two changes with the same BasePrecedentId, the later one replaces the
        /// earlier because each entry removes its match first.
        /// </summary>
        public void AddToList(List<LocalPrecedentChange> localPrecedentChanges)
        {
            _sqliteLocalPrecedentChangeRepo.AddToList(localPrecedentChanges);
            var fileName = Path.Combine(DataFileFolder, ListFileName);
            if (!File.Exists(fileName))
            {
                // create new 
                new XElement("LocalList", new XAttribute("created", DateTime.Now.ToString("yyyy-MM-dd"))).Save(fileName);
            }

            var localList = XmlFile.ExclusiveRead(fileName);

            foreach (var localPrecedentChange in localPrecedentChanges)
            {
                var exist = "Local[BasePrecedentId=\"" + localPrecedentChange.BasePrecedentId + "\"]";
                // rewind, remove the existing one first
                XmlHelper.Find(localList, exist)?.Remove();
                // add
                localList.Add(localPrecedentChange.ToListEntry());
            }
            // save timestamp
            XmlHelper.SetAttr(localList, Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(localList, fileName);
        }

        public void AddToList(LocalPrecedentChange localPrecedentChange)
        {
            _sqliteLocalPrecedentChangeRepo.AddToList(localPrecedentChange);
            AddToListXml(localPrecedentChange);
        }

        /// <summary>
        /// Writes the change's list entry to a new file in the context's list-update folder and
        /// queues a file-change message for it. The name is local ticks, PrefId and "_L", for
        /// example "638000000000000000_42_L.xml". The message is queued only when ExclusiveSave
        /// reports success.
        /// </summary>
        public void FireChangeNotification(LocalPrecedentChange localPrecedentChange)
        {
            // generate a local file with the current time
            long ticks = DateTime.Now.Ticks;
            var listUpdateFile = Path.Combine(ContextManager.CurrentContext.Storage.ListUpdateFolder,
                                              ticks + "_" + localPrecedentChange.PrefId + "_L.xml");
            if (XmlFile.ExclusiveSave(localPrecedentChange.ToListEntry(), listUpdateFile))
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage { Action = LeapMessages.Action.FileChange, FilePaths = new List<string> { listUpdateFile } });
            }
        }

        /// <summary>
        /// Reads the file written by Save for that id. Blank ids are rejected before any path is
        /// built.
        /// </summary>
        public LocalPrecedentChange Find(string basePrecedentId)
        {
            if (string.IsNullOrWhiteSpace(basePrecedentId))
                throw new ArgumentException(@"basePrecedentId cannot be null or empty.");

            return new LocalPrecedentChange(XmlFile.ExclusiveRead(Path.Combine(DataFileFolder, basePrecedentId + ".xml")));
        }

        /// <summary>
        /// Returns the oldest *.xml file in Send, by creation time, as a change, or null when none
        /// is left. Files named blank or "0", and files whose content fails IsValid, are moved to
        /// Poison and the search starts again. Poison is a subfolder, and GetFiles only lists the
        /// top folder, so moved files are not picked again.
        /// </summary>
        public LocalPrecedentChange GetFromChangeQueue()
        {
            if (!Directory.Exists(SendFolder))
                Directory.CreateDirectory(SendFolder);
            string fileName = null;
            try
            {
                var dir = new DirectoryInfo(SendFolder);
                FileInfo firstFile = dir.GetFiles("*.xml").OrderBy(f => f.CreationTime).FirstOrDefault();
                if (firstFile == null)
                    return null;
                if (firstFile.IsReadOnly)
                    firstFile.IsReadOnly = false;
                var id = Path.GetFileNameWithoutExtension(firstFile.FullName);
                if (string.IsNullOrWhiteSpace(id) || id == @"0")
                {
                    SaveToPoison(firstFile.FullName);
                    return GetFromChangeQueue();
                }
                else
                    fileName = firstFile.FullName;
                // FileName is kept so that RemoveFromChangeQueue and MoveToPoisonQueue can find
                // the same file in Send later.
                var localPrecedentChange = new LocalPrecedentChange(XmlFile.ExclusiveRead(firstFile.FullName)) { FileName = fileName };
                if (!localPrecedentChange.IsValid())
                {
                    SaveToPoison(firstFile.FullName);
                    return GetFromChangeQueue();
                }
                return localPrecedentChange;
            }
            catch (XmlException xmlEx)
            {
                _log.Error(xmlEx);
                SaveToPoison(fileName);
            }
            return null;
        }

        /// <summary>
        /// Moves a file into Poison under the same name, replacing any file already there.
        /// </summary>
        private void SaveToPoison(string file)
        {
            var fileName = Path.GetFileName(file);
            if (fileName == null)
                return;
            var poison = Path.Combine(PoisonFolder, fileName);
            if (!Directory.Exists(PoisonFolder))
            {
                Directory.CreateDirectory(PoisonFolder);
            }
            if (File.Exists(poison))
                FileHelper.TryDelete(poison);

            File.Move(file, poison);
        }

        /// <summary>
        /// Only the file name part of FileName is used, combined with the current Send folder.
        /// </summary>
        public void RemoveFromChangeQueue(LocalPrecedentChange localPrecedentChange)
        {
            var fileName = Path.GetFileName(localPrecedentChange.FileName);

            if (fileName == null)
            {
                _log.Error("cannot resolved file name for local precedent change " + localPrecedentChange.PrefId);
                return;
            }

            // remove it now from daybook/queue folder
            var file = Path.Combine(SendFolder, fileName);

            FileHelper.TryDelete(file);
        }

        public void MoveToPoisonQueue(LocalPrecedentChange localPrecedentChange)
        {
            var fileName = Path.GetFileName(localPrecedentChange.FileName);

            if (fileName == null)
            {
                _log.Error("cannot resolve file name for local precedent change " + localPrecedentChange.PrefId);
                return;
            }
            // should be in daybook/queue folder
            var file = Path.Combine(SendFolder, fileName);
            SaveToPoison(file);
        }

        private string PoisonFolder
        {
            get { return Path.Combine(SendFolder, "Poison"); }
        }

        private string SendFolder
        {
            get { return Path.Combine(DataFileFolder, "Send"); }
        }

        /// <summary>
        /// Creates the folder on every read if it is missing, so all paths built from it point into
        /// an existing directory.
        /// </summary>
        private string DataFileFolder
        {
            get
            {
                string dataFileFolder = _dataFileFolder ?? ContextManager.CurrentContext.Storage.LocalPrecedentChangeFolder;

                if (!Directory.Exists(dataFileFolder))
                {
                    Directory.CreateDirectory(dataFileFolder);
                }

                return dataFileFolder;
            }
        }

        /// <summary>
        /// Returns a fresh instance with default settings, not this one.
        /// </summary>
        public IRepository New()
        {
            return new FSLocalPrecedentChangeRepository();
        }
    }
}
