/*
 * Keeps each matter as XML files in a matter folder: the matter itself, plus separate task list,
 * card list and folder list files named by the matter's GUID. It also reads queued matters from a
 * "Send" subfolder. Save removes the Cards element and writes it to its own card list file before
 * writing the matter file, and GetFromChangeQueue merges that card list back into a matter it
 * reads from the queue. Writes go through XmlFile.ExclusiveSave, and only a save that returns
 * true, with notification requested, enqueues a FileUpdateMessage naming the written paths on the
 * communicator. Queued files that cannot be used are moved into Send/Poison.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using log4net;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using BrataNia.SuperDiary.Models;
using Action = BrataNia.Client.Sync.LeapMessages.Action;

namespace BrataNia.Client.Sync.Repositories
{
    public class FileMatterRepository : IMatterRepository
    {
        /// <summary>
        /// May be null, in which case MatterFolder falls back to the current context's storage
        /// folder on every access.
        /// </summary>
        private readonly string _matterFolder;
        private readonly ILog _log;

        /// <summary>
        /// Matches names that begin with a GUID in 8-4-4-4-12 hex form followed by ".xml", for
        /// example "0a1b2c3d-0000-1111-2222-333344445555.xml".
        /// </summary>
        private const string MatterFileNamePattern = @"^[A-Fa-f0-9]{8}(?:-[A-Fa-f0-9]{4}){3}-[A-Fa-f0-9]{12}\.xml";

        private readonly INordeDorCommunicator _nordeDorCommunicator;

        /// <summary>
        /// Passing nulls makes the folder come from the current context and the communicator from
        /// the object builder; New() relies on this.
        /// </summary>
        public FileMatterRepository() : this(null, null)
        {
        }

        public FileMatterRepository(string matterFolder, INordeDorCommunicator nordeDorCommunicator)
        {
            _matterFolder = matterFolder;
            _log = LogManager.GetLogger("FileMatterRepository");
            _nordeDorCommunicator = nordeDorCommunicator ?? ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        private string MatterFolder
        {
            // Evaluated on each access, so a repository built without a folder follows whichever
            // context is current at call time.
            get { return _matterFolder ?? ContextManager.CurrentContext.Storage.MatterFolder; }
        }

        private string SendFolder
        {
            get { return Path.Combine(MatterFolder, "Send"); }
        }

        /// <summary>
        /// The order matters: SplitMatterCards detaches the Cards element from matter.Data, so the
        /// matter file written next no longer holds the cards. This changes the caller's matter
        /// object.
        /// </summary>
        public void Save(Matter matter, bool notifyNordeDor = true)
        {
            SplitMatterCards(matter);
            SaveToFile(matter, notifyNordeDor);
        }

        /// <summary>
        /// The result lists the given tasks first. After them come existing tasks that have no
        /// SuperDiaryTaskId element and whose TaskId is not among the given tasks. For example, an
        /// existing local task with TaskId 1, an existing task with a SuperDiaryTaskId, and new
        /// tasks 1 and 2 give just the new tasks 1 and 2.
        /// </summary>
        public void ReplaceSuperDiaryTasks(Guid matterId, List<SuperDiaryTaskFull> superDiaryTasks)
        {
            var newTaskList = superDiaryTasks.Select(t => t.ToXml()).ToList();

            var mattersXmlPath = Path.Combine(MatterFolder, matterId + "_TaskList.xml");
            if (File.Exists(mattersXmlPath))
            {
                var xml = XmlFile.ExclusiveRead(mattersXmlPath);
                newTaskList.AddRange(xml.FindMany("Task")
                    .Where(t =>
                        t.Element("SuperDiaryTaskId") == null &&
                        superDiaryTasks.All(sdt => sdt.TaskId != t.Get<Guid>("TaskId"))));
            }

            // Overwrites the whole task list file, or creates it if it was missing.
            XmlFile.ExclusiveSave(new XElement("Tasks", newTaskList), mattersXmlPath);
        }

        public void SaveTaskList(TaskList taskList)
        {
            var filePath = Path.Combine(MatterFolder, taskList.MatterId + "_TaskList.xml");
            XmlFile.ExclusiveSave(taskList.Data, filePath);
        }

        /// <summary>
        /// A missing task list file starts as an empty Tasks element, so the first task creates the
        /// file.
        /// </summary>
        public void AddToTaskList(Task task)
        {
            var filePath = Path.Combine(MatterFolder, task.MatterId + "_TaskList.xml");
            var taskList = File.Exists(filePath)
                ? new TaskList(XmlFile.ExclusiveRead(filePath))
                : new TaskList(new XElement("Tasks"));
            taskList.AddOrUpdate(task);
            XmlFile.ExclusiveSave(taskList.Data, filePath);
        }

        /// <summary>
        /// Each side is updated only when that matter's own .xml file exists in the folder. If the
        /// original matter file is absent, the task stays in the old list. If the target matter
        /// file is absent, the task is not added anywhere.
        /// </summary>
        public void MoveTask(Task task)
        {
            if (!task.OriginalMatterId.HasValue)
            {
                _log.Error(@"can not move task without original matter id");
                return;
            }

            // update original taskList by removing the task
            if (File.Exists(Path.Combine(MatterFolder, task.OriginalMatterId + ".xml")))
            {
                var originalFilePath = Path.Combine(MatterFolder, task.OriginalMatterId + "_TaskList.xml");
                // A missing task list is treated as empty, so the removal still writes a (possibly
                // empty) list file.
                TaskList originalTaskList = new TaskList(File.Exists(originalFilePath) ? XmlFile.ExclusiveRead(originalFilePath) : new XElement("Tasks"));
                originalTaskList.Remove(task);
                XmlFile.ExclusiveSave(originalTaskList.Data, originalFilePath);
            }

            // update new taskList by adding the task
            if (File.Exists(Path.Combine(MatterFolder, task.MatterId + ".xml")))
            {
                var newFilePath = Path.Combine(MatterFolder, task.MatterId + "_TaskList.xml");
                TaskList newTaskList = new TaskList(File.Exists(newFilePath) ? XmlFile.ExclusiveRead(newFilePath) : new XElement("Tasks"));
                newTaskList.AddOrUpdate(task);
                XmlFile.ExclusiveSave(newTaskList.Data, newFilePath);
            }
        }

        public void RemoveFromTaskList(Task task)
        {
            // Unlike AddToTaskList, a missing file is not created here; the call simply does
            // nothing.
            var filePath = Path.Combine(MatterFolder, task.MatterId + "_TaskList.xml");
            if (!File.Exists(filePath)) return;

            var taskList = new TaskList(XmlFile.ExclusiveRead(filePath));
            taskList.Remove(task);
            XmlFile.ExclusiveSave(taskList.Data, filePath);
        }

        /// <summary>
        /// Move cards from the matter to its own card list file
        /// Add necessary attributes to the card list
        /// </summary>
        private void SplitMatterCards(Matter matter)
        {
            // The card list file sits beside the matter file and is named
            // "<MatterGuid>_CardList.xml". The version stamp is read before the Cards element is
            // removed.
            var cardListPath = Path.Combine(MatterFolder, string.Format("{0}_CardList.xml", matter.MatterGuid));
            var modifiedUserId = matter.Data.GetOptional<string>("Version/ModifiedUserId");
            var instanceGuid = matter.Data.GetOptional<string>("Version/InstanceGuid");

            var mattersCard = matter.Data.Find("Cards");
            // With no Cards element nothing is written, and any existing card list file is left as
            // it was.
            if (mattersCard == null) return;

            // Absent version values are stored as empty attributes, so both attributes are always
            // present on a saved card list.
            mattersCard.AddOrUpdateAttr("ModifiedUserId", modifiedUserId ?? "");
            mattersCard.AddOrUpdateAttr("InstanceGuid", instanceGuid ?? "");

            // Detaching first means the element becomes the root of the card list file and is gone
            // from matter.Data when SaveToFile runs.
            mattersCard.Remove();
            XmlFile.ExclusiveSave(mattersCard, cardListPath);
        }


        private void SaveToFile(Matter matter, bool notifyNordeDor = true)
        {
            var filePath = Path.Combine(MatterFolder, matter.MatterGuid + ".xml");
            // No message is enqueued when ExclusiveSave reports false, even if notifyNordeDor is
            // true.
            if (XmlFile.ExclusiveSave(matter.Data, filePath) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = new List<string> { filePath }
                });
            }
        }

        public void RemoveFromChangeQueue(Matter matter)
        {
            // Only the file name part of matter.FileName is used, so the file removed is the one
            // of that name in the Send folder. GetFromChangeQueue sets FileName to that path.
            var fileName = Path.GetFileName(matter.FileName);
            if (fileName == null)
            {
                _log.Error("cannot resolve matter file name for " + matter.MatterGuid);
                return;
            }

            var filePath = Path.Combine(SendFolder, fileName);
            var fileInfo = new FileInfo(filePath);
            // A read-only file would block deletion, so the flag is cleared first.
            if (fileInfo.Exists && fileInfo.IsReadOnly)
            {
                fileInfo.IsReadOnly = false;
            }

            FileHelper.TryDelete(filePath);
        }

        public Matter GetFromChangeQueue()
        {
            // The Send folder is created on demand, so an empty queue returns null instead of
            // throwing.
            if (!Directory.Exists(SendFolder)) Directory.CreateDirectory(SendFolder);
            string filePath = null;
            try
            {
                var sendDir = new DirectoryInfo(SendFolder);

                // Picks the oldest file by creation time among the GUID-named .xml files; other
                // files in Send are ignored.
                var firstMatterFile = sendDir
                    .GetFiles("*.xml")
                    .OrderBy(f => f.CreationTime)
                    .Where(f => Regex.IsMatch(f.Name, MatterFileNamePattern))
                    .Take(1)
                    .FirstOrDefault();

                if (firstMatterFile == null) return null;

                var guidMatterName = Path.GetFileNameWithoutExtension(firstMatterFile.FullName);
                if (string.IsNullOrWhiteSpace(guidMatterName) || guidMatterName == "0")
                {
                    SaveToPoison(firstMatterFile.FullName);
                    // The moved file is no longer in Send, so the repeated call moves on to the
                    // next oldest candidate.
                    return GetFromChangeQueue();
                }

                // Set only after the name checks, so the catch block knows which file to move. If
                // the exception comes earlier, filePath is null and SaveToPoison returns after
                // creating the Poison folder.
                filePath = firstMatterFile.FullName;

                // FileName keeps the queued file's full path so RemoveFromChangeQueue can later
                // delete it.
                var matter = new Matter(XmlFile.ExclusiveRead(firstMatterFile.FullName))
                {
                    FileName = filePath
                };

                // The card list is read from the matter folder, not from Send, and is merged only
                // if it exists.
                var cardListPath = Path.Combine(MatterFolder,
                    string.Format("{0}_CardList.xml", matter.MatterGuid));

                if (File.Exists(cardListPath))
                {
                    matter.MergeCardListXml(XmlFile.ExclusiveRead(cardListPath));
                }

                _log.Debug(@"found new matter " + firstMatterFile.Name);
                return matter;
            }
            catch (System.Xml.XmlException ex)
            {
                // An XmlException from either the queued file or the card list moves the queued
                // file to Poison, and null is returned. Other exceptions propagate.
                _log.Error(ex);
                SaveToPoison(filePath);
            }

            return null;
        }

        // conform to IRepository factory
        public IRepository New()
        {
            return new FileMatterRepository();
        }

        public void MoveToPoisonQueue(Guid matterGuid)
        {
            // Targets "<guid>.xml" in the Send folder.
            var filePath = Path.Combine(SendFolder, matterGuid + ".xml");
            SaveToPoison(filePath);
        }

        private void SaveToPoison(string file)
        {
            // Poison is a subfolder of Send and is created on demand.
            var poisonFolder = Path.Combine(SendFolder, "Poison");
            if (!Directory.Exists(poisonFolder)) Directory.CreateDirectory(poisonFolder);
            var filename = Path.GetFileName(file);
            if (filename == null) return;
            var destination = Path.Combine(poisonFolder, filename);
            // An earlier poisoned file of the same name is deleted so the move can replace it.
            if (File.Exists(destination)) File.Delete(destination);
            File.Move(file, destination);
        }

        public void AddToDocList(Guid matterGuid, Document doc)
        {
            // This method itself opens no file. It converts the document to an entry and hands it
            // to MatterDocList, built from the matter GUID alone.
            var docList = new MatterDocList(matterGuid);
            var entry = MatterDocListEntry.FromDocument(doc);
            docList.AddOrReplace(entry);
        }

        //This method will trigger change notification when merge document, should use with caution.
        public void AddToDocListAndFireChangeNotification(Guid matterGuid, Document doc)
        {
            var docList = new MatterDocList(matterGuid);
            var entry = MatterDocListEntry.FromDocument(doc);
            docList.AddOrReplaceAndFireChangeNotification(entry);
        }

        public void AddToDocList(Guid matterGuid, SearchOrder searchOrder)
        {
            var docList = new MatterDocList(matterGuid);
            // Same as the document overload, but the entry is built from the search order.
            docList.AddOrReplace(MatterDocListEntry.FromSearchOrder(searchOrder));
        }

        //This method will trigger change notification when merge search order, should use with caution.
        public void AddToDocListAndFireChangeNotification(Guid matterGuid, SearchOrder searchOrder)
        {
            var docList = new MatterDocList(matterGuid);
            docList.AddOrReplaceAndFireChangeNotification(MatterDocListEntry.FromSearchOrder(searchOrder));
        }

        public MatterWithCards FindMatterWithCards(Guid matterGuid)
        {
            // The matter file is read without an existence check; a missing card list gives an empty one.
            var matterFilePath = Path.Combine(MatterFolder, matterGuid + ".xml");
            var matter = new MatterWithCards
            {
                Matter = new Matter(XmlFile.ExclusiveRead(matterFilePath))
            };
            // A missing card list is treated as an empty Cards element, so Cards is never null.
            var cardsFilePath = Path.Combine(MatterFolder, matterGuid + "_CardList.xml");
            matter.Cards = new MatterCardList(File.Exists(cardsFilePath) ? XmlFile.ExclusiveRead(cardsFilePath) : new XElement("Cards"));
            return matter;
        }

        public void RemoveFromDocList(Guid matterGuid, Guid searchOrDocGuid)
        {
            // Logs under the name "MatterRepository", not through _log.
            var logger = LogManager.GetLogger("MatterRepository");
            logger.Debug("remove document {" + searchOrDocGuid + "} from matter " + matterGuid);
            var docList = new MatterDocList(matterGuid);
            docList.Remove(searchOrDocGuid);
        }

        //This method will trigger change notification when remove document, should use with caution.
        public void RemoveFromDocListAndFireChangeNotification(Guid matterGuid, Guid searchOrDocGuid)
        {
            var logger = LogManager.GetLogger("MatterRepository");
            logger.Debug("remove document {" + searchOrDocGuid + "} from matter " + matterGuid);
            var docList = new MatterDocList(matterGuid);
            docList.RemoveAndFireChangeNotification(searchOrDocGuid);
        }

        public void SaveMatterDocFolder(MatterDocFolder docFolder)
        {
            // The folder list is stored per matter as "<MatterId>_Folders.xml" and overwritten on
            // each save.
            var filePath = Path.Combine(MatterFolder, string.Format("{0}_Folders.xml", docFolder.MatterId));
            XmlFile.ExclusiveSave(docFolder.Data, filePath);
        }

        /// <summary>
        /// Update ACL information for specified matters
        /// </summary>
        /// <param name="matterAclList">List of matter ACL data to update</param>
        public void UpdateMattersAcl(List<MatterAcl> matterAclList)
        {
            var updatedFiles = new List<string>();
            foreach (var matterAcl in matterAclList)
            {
                // Each matter has its own try block, so a failure is logged and the loop continues
                // with the next matter.
                try
                {
                    var filePath = Path.Combine(MatterFolder, matterAcl.MatterId.ToString() + ".xml");
                    // Matters without a file in the folder are skipped silently and not reported.
                    if (!File.Exists(filePath))
                    {
                        continue;
                    }

                    var xml = XmlFile.ExclusiveRead(filePath);

                    // A Staff element is created if the matter lacks one, so the role updates
                    // below always have a parent.
                    var staff = xml.Find("Staff");
                    if (staff is null)
                    {
                        staff = new XElement("Staff");
                        xml.Add(staff);
                    }
                    // Each of the four roles is written only when present. Its element is set to
                    // the staff id, then given an Access attribute with the AllowAccess value as
                    // text. A role that is null keeps whatever the file already held.
                    if (matterAcl.Credit != null)
                    {
                        staff.AddOrUpdate("Credit", matterAcl.Credit.StaffId);
                        var credit = staff.Find("Credit");
                        if (credit != null)
                        {
                            credit.AddOrUpdateAttr("Access", matterAcl.Credit.AllowAccess.ToString());
                        }
                    }
                    if (matterAcl.Responsible != null)
                    {
                        staff.AddOrUpdate("Responsible", matterAcl.Responsible.StaffId);
                        var responsible = staff.Find("Responsible");
                        if (responsible != null)
                        {
                            responsible.AddOrUpdateAttr("Access", matterAcl.Responsible.AllowAccess.ToString());
                        }
                    }
                    if (matterAcl.Acting != null)
                    {
                        staff.AddOrUpdate("Acting", matterAcl.Acting.StaffId);
                        var acting = staff.Find("Acting");
                        if (acting != null)
                        {
                            acting.AddOrUpdateAttr("Access", matterAcl.Acting.AllowAccess.ToString());
                        }
                    }
                    if (matterAcl.Assisting != null)
                    {
                        staff.AddOrUpdate("Assisting", matterAcl.Assisting.StaffId);
                        var assisting = staff.Find("Assisting");
                        if (assisting != null)
                        {
                            assisting.AddOrUpdateAttr("Access", matterAcl.Assisting.AllowAccess.ToString());
                        }
                    }

                    var ACL = xml.Find("ACL");
                    if (ACL is null)
                    {
                        ACL = new XElement("ACL");
                        xml.Add(ACL);
                    }
                    ACL.AddOrUpdateAttr("Enabled", matterAcl.AclEnabled.ToString());
                    // Existing Id children are removed before the allowed ids are added, so the
                    // list is replaced, not merged. An empty AllowedStaffIds leaves no Id
                    // elements.
                    ACL.Elements("Id").Remove();
                    foreach (var id in matterAcl.AllowedStaffIds)
                    {
                        ACL.Add(new XElement("Id", id));
                    }

                    // Only files whose save returned true are collected for notification.
                    if (XmlFile.ExclusiveSave(xml, filePath))
                    {
                        updatedFiles.Add(filePath);
                        _log.Debug($"Updated ACL information for matter: {matterAcl.MatterId}");
                    }
                }
                catch (Exception ex)
                {
                    _log.Error($"Error updating ACL for matter {matterAcl.MatterId}: {ex.Message}", ex);
                }
            }

            // Notify NordeDor about file changes
            if (updatedFiles.Count > 0)
            {
                // All updated files go in a single message; if no save succeeded, nothing is sent.
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = updatedFiles
                });
            }
        }
    }
}
