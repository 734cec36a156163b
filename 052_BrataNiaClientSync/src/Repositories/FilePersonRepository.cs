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
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    /// <summary>
    ///  repository for Person Data
    /// </summary>
    internal class FilePersonRepository : IPersonRepository
    {
        private readonly INordeDorCommunicator _nordeDorCommunicator;
        private readonly ILog _log;
        private readonly IPersonRepository _sqlitePersonRepo = new SQLitePersonRepository();
        
        
        public FilePersonRepository()
        {
            _nordeDorCommunicator = ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
            _log = LogManager.GetLogger("FilePersonRepository");
        }

        /// <summary>
        /// folder where all the contact files are saved in this institution
        /// </summary>
        private static string PersonFolder
        {
            get
            {
                return ContextManager.CurrentContext.Storage.PersonFolder;
            }
        }

        /// <summary>
        /// folder where all the send files for contact changes are saved in this institution
        /// </summary>
        private static string SendFolder
        {
            get
            {
                return Path.Combine(PersonFolder, "Send");
            }
        }

        /// <summary>
        /// save the person data
        /// </summary>
        /// <param name="person"></param>
        public void Save(Person person)
        {
            string path = Path.Combine(PersonFolder, person.PersonGuid + ".xml");
            XmlFile.ExclusiveSave(person.Data, path);
        }

        public void MoveToPoisonQueue(Guid personId)
        {
            SaveToPoison(Path.Combine(SendFolder, personId + ".xml"));
        }

        public IRepository New()
        {
            return new FilePersonRepository();
        }

        /// <summary>
        /// overwrite the entire PersonList.xml
        /// </summary>
        /// <param name="personList"></param>
        public void SavePersonList(PersonList personList)
        {
            // The SQLite mirror is written before the XML file, so if the XML save throws the two
            // stores can disagree until the next full list save.
            _sqlitePersonRepo.SavePersonList(personList);
            string path = Path.Combine(PersonFolder, "PersonList.xml");
            personList.Save(path);
        }

        /// <summary>
        /// merge the given person list to the existing person list 
        /// </summary>
        public void MergePersonList(PersonList personList)
        {
            var newCards =
                XmlHelper.FindMany(personList.Data, "Person")
                    .Select(xml => new PersonListEntry(xml)).ToList();

            if (!newCards.Any())
            {
                _log.Debug("There are no new persons to merge into the person list");
                return;
            }

            _log.Debug(string.Format("There are {0} new persons to merge into the person list", newCards.Count()));

            SavePersonListEntries(newCards);
        }
        
        /// <summary>
        /// overwrite the entire PersonList.xml
        /// </summary>
        /// <param name="personList"></param>
        public void SavePersonListNoMap(PersonList personList)
        {
            _sqlitePersonRepo.SavePersonListNoMap(personList);
            string path = Path.Combine(PersonFolder, "PersonList.xml");
            personList.Save(path);
        }

       
        /// <summary>
        /// Add or update the person in PersonList.xml
        /// </summary>
        /// <param name="entry"></param>
        public void SavePersonListEntry(PersonListEntry entry)
        {
            SavePersonListEntries(new List<PersonListEntry>{entry});
        }
        
        /// <summary>
        /// Add or update the entries in PersonList.xml
        /// </summary>
        /// <param name="entries"></param>
        public void SavePersonListEntries(List<PersonListEntry> entries)
        {
            // Entries are only merged into an existing PersonList.xml; until a full list has been
            // saved, single-entry updates are dropped for both the XML file and the SQLite mirror.
            string path = Path.Combine(PersonFolder, "PersonList.xml");
            if (!File.Exists(path))
            {
                _log.Debug("PersonList.xml has not been created. Ignoring person list entry update for " + 
                           string.Join(",", entries.Select(entry => entry.PersonGuid)));
                return;
            }
            
            // The SQLite mirror is upserted only after the file check passes, keeping it in step
            // with the XML list.
            _sqlitePersonRepo.SavePersonListEntries(entries);
            PersonList list = new PersonList(XmlFile.ExclusiveRead(path));

            // AddOrReplace keeps one entry per person, so a duplicate in the input ends with the
            // last one winning.
            foreach (var e in entries)
            {
                list.AddOrReplace(e);
            }
            
            list.Flush(path);
        }

        public void SavePersonListEntryAndFireChangeNotification(PersonListEntry entry)
        {
            SavePersonListEntry(entry);
            // Ticks lead the file name so notification files sort by creation time; the trailing
            // "P" marks a person change.
            var ticks = DateTime.Now.Ticks;
            var fileName = string.Format("{0}_{1}_{2}", ticks, entry.PersonGuid, "P");
            var filePath = Path.Combine(ContextManager.CurrentContext.Storage.ListUpdateFolder, fileName + ".xml");

            // The desktop is told of the change only when the file was actually written.
            if (XmlFile.ExclusiveSave(entry.Data, filePath))
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = LeapMessages.Action.FileChange,
                    FilePaths = new List<string> {filePath}
                });
            }
        }

        /// <summary>
        /// search globally for the person with the given GUID
        /// </summary>
        /// <param name="personId"></param>
        /// <returns></returns>
        public Person FindByGlobalId(Guid personId)
        {
            string path = Path.Combine(PersonFolder, personId + ".xml");
            if (File.Exists(path))
            {
                return new Person(XmlFile.ExclusiveRead(path));
            }
            return null;
        }

        /// <summary>
        /// Throws if PersonList.xml does not exist, unlike FindByGlobalId which returns null for a
        /// missing file.
        /// </summary>
        public PersonListEntry FindPersonListEntry(Guid personGuid)
        {
            string path = Path.Combine(PersonFolder, "PersonList.xml");
            var personList = new PersonList(XmlFile.ExclusiveRead(path));
            return personList.Find(personGuid);
        }

        /// <summary>
        /// get the oldest file from the person sending queue folder and convert it to a person object
        /// </summary>
        /// <returns> a person object or null if there are no files in the sending queue folder</returns>
        public Person GetFromChangeQueue()
        {
            //ensure that the send folder exists
            if (!Directory.Exists(SendFolder))
            {
                Directory.CreateDirectory(SendFolder);
            }
            string badFile = null;
            try
            {
                DirectoryInfo dir = new DirectoryInfo(Path.Combine(PersonFolder, "Send"));
                FileInfo oldest = dir.GetFiles("*.xml").OrderBy(f => f.CreationTime).FirstOrDefault();

                //if there are no files in the folder, return null
                if (oldest == null)
                {
                    return null;
                }

                //make sure the file is writable
                if (oldest.IsReadOnly)
                {
                    oldest.IsReadOnly = false;
                }

                string id = Path.GetFileNameWithoutExtension(oldest.FullName);
                // A file named "0" or with a blank name carries no usable id; it is moved to
                // Poison and the next file is tried, recursing once per bad file.
                if (string.IsNullOrWhiteSpace(id) || id == "0")
                {
                    // couldn't parse an id from the filename
                    SaveToPoison(oldest.FullName);

                    // get another message if available
                    return GetFromChangeQueue();
                }

                // Set only after the name check, so a parse failure below poisons exactly the file
                // being read.
                badFile = oldest.FullName;

                return new Person(XmlFile.ExclusiveRead(oldest.FullName))
                {
                    FileName = badFile,
                };
            }
            catch (XmlException exception)
            {
                _log.Error(exception);
                SaveToPoison(badFile);
            }
            return null;
        }

        /// <summary>
        /// remove the person from the sending queue folder
        /// </summary>
        /// <param name="person"></param>
        public void RemoveFromChangeQueue(Person person)
        {
            // Only the file name is kept, so the delete always targets SendFolder whatever
            // directory FileName held.
            string file = Path.GetFileName(person.FileName);
            if (file == null)
            {
                _log.Error("cannot resovled person file name for person " + person.PersonGuid);
                return;
            }

            FileHelper.TryDelete(Path.Combine(SendFolder, file));
        }

        /// <summary>
        /// Any earlier poison file with the same name is replaced, since File.Move fails if the
        /// destination exists.
        /// </summary>
        private static void SaveToPoison(string file)
        {
            string fileName = Path.GetFileName(file);
            if (fileName == null)
            {
                return;
            }

            string poisonDir = Path.Combine(SendFolder, "Poison");
            if (!Directory.Exists(poisonDir))
            {
                Directory.CreateDirectory(poisonDir);
            }

            string destFile = Path.Combine(poisonDir, fileName);
            if (File.Exists(destFile))
            {
                File.Delete(destFile);
            }

            File.Move(file, destFile);
        }
    }
}
