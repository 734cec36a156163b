/*
 * Keeps the matter list as an XML file named MatterList.xml in the matter folder and mirrors each
 * change into three SQLite repositories for list, card and access-control rows. Most writes end in
 * AddToAllMatterList, which upserts the SQLite list rows first and then reads, edits and saves the
 * XML file, removing archived matters instead of storing them. The description, status and ACL
 * updates edit matter elements in place and save the file themselves. Changed entries can also be
 * written as separate files to the list-update folder and queued on the communicator as
 * file-change messages.
 */
using MatterStatus = Leap.SyncMessage.Common.Requests.MatterStatus;
using System.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Xml;
using Action = BrataNia.Client.Sync.LeapMessages.Action;

namespace BrataNia.Client.Sync.Repositories
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Xml.Linq;
    using log4net;
    using Channel;

    /// <summary>
    /// The file based matter list repo.
    /// </summary>
    internal class FileMatterListRepository : IMatterListRepository
    {
        private const string MatterListFileName = "MatterList.xml";
        /// <summary>
        /// Full path of the XML matter list. Every read and save in this class uses it, and the
        /// SQLite list repository reads a file of the same name when seeding its table.
        /// </summary>
        private readonly string allMatterListFile;
        /// <summary>
        /// Each SQLite mirror is built with its own default constructor, so the constructor
        /// arguments below do not reach them.
        /// </summary>
        private readonly IMatterListRepository _sqliteMatterListRepo = new SQLiteMatterListRepository();
        private readonly IMatterCardRepository _sqliteMatterCardRepo = new SQLiteMatterCardRepository();
        private readonly IMatterAccessControlRepository _sqliteMatterAccessControlRepo = new SQLiteMatterAccessControlRepository();
        private readonly INordeDorCommunicator _nordeDorCommunicator;
        /// <summary>
        /// Returns an instance built with the default constructor, so its folder and communicator
        /// come from the current context and object builder, not from this instance.
        /// </summary>
        public IRepository New()
        {
	        return new FileMatterListRepository();
        }
        public FileMatterListRepository():this(null, null)
        {
        }

        public FileMatterListRepository(string matterFolder, INordeDorCommunicator nordeDorCommunicator)
        {
            // A null folder falls back to the matter folder of the current context's storage.
            matterFolder = matterFolder ?? ContextManager.CurrentContext.Storage.MatterFolder;
            this.allMatterListFile = Path.Combine(matterFolder, MatterListFileName);
            // A null communicator is resolved from the object builder.
            this._nordeDorCommunicator = nordeDorCommunicator ?? ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        /// <summary>
        /// Builds the list entry from the matter and its cards, then stores it through the
        /// single-entry path, which also refreshes card and access-control rows.
        /// </summary>
        public void AddToMatterList(MatterWithCards matterCards)
        {
			MatterListEntry matterListEntry = MatterListEntry.FromMatter(matterCards);          
            this.AddToAllMatterList(matterListEntry);
        }

        public void SaveMatterListEntry(MatterListEntry entry)
        {
            this.AddToAllMatterList(entry);
        }

        /// <summary>
        /// Saves before notifying, so the notification file holds the data that was just stored.
        /// </summary>
        public void SaveMatterListEntryAndFireChangeNotification(MatterListEntry entry)
        {
            this.SaveMatterListEntry(entry);
            this.FireChangeNotification(entry);
        }

        /// <summary>
        /// Writes the entry's XML to the list-update folder under a name made of the tick count,
        /// the matter guid and "_M.xml", so the files sort by write time. A file-change message for
        /// that path is queued only when the exclusive save returns true, so a failed save sends
        /// nothing.
        /// </summary>
        private void FireChangeNotification(MatterListEntry entry)
        {
            var changedFile = ContextManager.CurrentContext.Storage.ListUpdateFolder;
            var timestamp = DateTime.Now.Ticks;
            var path = Path.Combine(changedFile, timestamp + "_" + entry.MatterGuid + "_M.xml");
            if (XmlFile.ExclusiveSave(entry.Data, path))
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage { Action = LeapMessages.Action.FileChange, FilePaths = new List<string> { path } });
            }
        }
  
        /// <summary>
        /// Replaces rather than merges: ReplaceList in the SQLite list repository receives all
        /// entries, card and access-control rows are replaced from the list, and the file is
        /// overwritten with the list as given. Archived entries are not filtered out on this path.
        /// </summary>
        public void SaveMatterList(MatterList matterList)
        {
            this._sqliteMatterListRepo.SaveMatterList(matterList);
            this._sqliteMatterCardRepo.ReplaceMatterCardListEntries(matterList);
            this._sqliteMatterAccessControlRepo.ReplaceMatterAccessControlListEntries(matterList);
            matterList.Save(this.allMatterListFile);
        }
        public void MergeMatterList(MatterList matterList)
        {
            // Each Matter element of the incoming list becomes one entry. A list with no Matter
            // elements only logs and returns, leaving the file and the tables untouched.
            var matterListEntries = matterList.Data.FindMany("Matter").Select(MatterListEntry.FromXml).ToList();

            if (!matterListEntries.Any())
            {
                _log.Debug("There are no new matters to merge into the matter list");
                return;
            }

            _log.Debug($"There are {matterListEntries.Count} new matters to merge into the matter list");

            // Card and access-control rows are replaced here because the multi-entry
            // AddToAllMatterList updates only the list table and the file.
            this._sqliteMatterCardRepo.ReplaceMatterCardListEntries(matterListEntries);
            _sqliteMatterAccessControlRepo.ReplaceMatterAccessControlListEntries(matterListEntries);
            this.AddToAllMatterList(matterListEntries);
        }
        /// <summary>
        /// Rewrites matter descriptions after a card was renamed. The card data must carry a
        /// PreviousShortName or a PreviousFullName; with neither, or when the XML file is absent,
        /// nothing changes.
        /// </summary>
        public void UpdateMatterDescription(CardListEntry cardListEntry)
        {
            var previousShortName = cardListEntry.Data.GetOptional<string>("PreviousShortName");
            var previousFullName = cardListEntry.Data.GetOptional<string>("PreviousFullName");

            if (string.IsNullOrWhiteSpace(previousShortName) && string.IsNullOrWhiteSpace(previousFullName))
            {
                return;
            }
            _log.Debug(this.allMatterListFile);
            if (!File.Exists(this.allMatterListFile))
            {
                return;
            }

            var list = new AllMatterList(XmlFile.ExclusiveRead(this.allMatterListFile));
            _log.Info($"Find card {cardListEntry.CardGuid} in matter list");
            // Only matters linked to this card are edited.
            var matters = list.FindByClientCard(cardListEntry.CardGuid).ToList();

            var shortName = cardListEntry.ShortName;
            var fullName = cardListEntry.FullName;
            
            _log.Info("Previous short name " + previousShortName);
            _log.Info("New short name " + shortName);
            
            _log.Info("Previous full name " + previousFullName);
            _log.Info("New full name " + fullName);

            var updatedMatters = new List<MatterListEntry>();
            
            foreach (var matter in matters)
            {
                var updated = false;
                _log.Info(matter);
                
                if (!string.IsNullOrWhiteSpace(previousShortName))
                {
                    var shortDescription = matter.Find("Description/First");
                    if (shortDescription != null)
                    {
                        // The description is a comma-separated list, and the first part equal to
                        // the old name is replaced. For "Smith, Jones" with previous name "Jones"
                        // and new name "Brown", the parts trim to Smith and Jones, Jones matches,
                        // and the result is "Smith, Brown".
                        var newFirst = shortDescription.Value.ReplaceFirstOccurrenceWith(previousShortName, shortName);
                        _log.Info("New first description " + newFirst);
                        shortDescription.Value = newFirst;
                        // This is set whenever the description element exists, even when no part
                        // matched, so such a matter is still re-read, notified and upserted.
                        updated = true;
                    }
                }


                if (!string.IsNullOrWhiteSpace(previousFullName))
                {
                    var fullDescription = matter.Find("Description/FirstLong");
                    if (fullDescription != null)
                    {
                        var newFirst = fullDescription.Value.ReplaceFirstOccurrenceWith(previousFullName , fullName);
                        _log.Info("New first description long " + newFirst);
                        fullDescription.Value = newFirst;
                        updated = true;
                    }
                }

                if (updated)
                {
                    var entry = MatterListEntry.FromXml(matter);
                    updatedMatters.Add(entry);
                    // Here notifications are written before the SQLite upsert and the file save
                    // below. The status and ACL updates notify only after saving.
                    FireChangeNotification(entry);
                }
            }

            // Only the list table is upserted; card and access-control rows stay as they were.
            _sqliteMatterListRepo.AddToAllMatterList(updatedMatters);
            list.Save(this.allMatterListFile);
        }

        /// <summary>
        /// Sets the Status element of each matter named in the list and skips ids that are not in
        /// the file. When the file is missing, an error is logged and SQLite is not touched.
        /// </summary>
        public void UpdateMattersStatuses(List<MatterStatus> matterStatusList)
        {
            if (!File.Exists(allMatterListFile))
            {
                _log.Error($"File {this.allMatterListFile} doesn't exist");
                return;
            }

            var list = new AllMatterList(XmlFile.ExclusiveRead(this.allMatterListFile));
            var updatedMatters = new List<MatterListEntry>();
            foreach (var matterStatus in matterStatusList)
            {
                // Matches on the guid attribute of the matter element, so the id must have the
                // same text form as the one stored in the file.
                var matter = list.Data.Find($"Matter[@guid='{matterStatus.MatterId}']");
                if (matter != null)
                {
                    matter.AddOrUpdate("Status", matterStatus.Status);
                    updatedMatters.Add(MatterListEntry.FromXml(matter));
                }
            }

            _sqliteMatterListRepo.AddToAllMatterList(updatedMatters);
            list.Save(this.allMatterListFile);
            updatedMatters.ForEach(FireChangeNotification);
        }

        /// <summary>
        /// Applies staff roles and access-control lists to matters found by guid and skips unknown
        /// ids.
        /// </summary>
        public void UpdateMattersAcl(List<MatterAcl> matterAclList)
        {
            if (!File.Exists(allMatterListFile))
            {
                _log.Error($"File {this.allMatterListFile} doesn't exist");
                return;
            }

            var list = new AllMatterList(XmlFile.ExclusiveRead(this.allMatterListFile));
            var updatedMatters = new List<MatterListEntry>();
            foreach (var matterAcl in matterAclList)
            {
                var matter = list.Data.Find($"Matter[@guid='{matterAcl.MatterId}']");
                if (matter != null)
                {
                    // A role is written only when it is present: its element gets the staff id and
                    // an Access attribute. A null role leaves the existing element as it is.
                    if (matterAcl.Credit != null)
                    {
                        matter.AddOrUpdate("Credit", matterAcl.Credit.StaffId);
                        var credit = matter.Find("Credit");
                        credit?.AddOrUpdateAttr("Access", matterAcl.Credit.AllowAccess.ToString());
                    }

                    if (matterAcl.Responsible != null)
                    {
                        matter.AddOrUpdate("Responsible", matterAcl.Responsible.StaffId);
                        var responsible = matter.Find("Responsible");
                        responsible?.AddOrUpdateAttr("Access", matterAcl.Responsible.AllowAccess.ToString());
                    }

                    if (matterAcl.Acting != null)
                    {
                        matter.AddOrUpdate("Acting", matterAcl.Acting.StaffId);
                        var acting = matter.Find("Acting");
                        acting?.AddOrUpdateAttr("Access", matterAcl.Acting.AllowAccess.ToString());
                    }

                    if (matterAcl.Assisting != null)
                    {
                        matter.AddOrUpdate("Assisting", matterAcl.Assisting.StaffId);
                        var assisting = matter.Find("Assisting");
                        assisting?.AddOrUpdateAttr("Access", matterAcl.Assisting.AllowAccess.ToString());
                    }

                    // An ACL element is created when the matter has none, so the Enabled attribute
                    // and the Id children always have a parent.
                    var acl = matter.Find("ACL");
                    if (acl == null)
                    {
                        acl = new XElement("ACL");
                        matter.Add(acl);
                    }

                    acl.AddOrUpdateAttr("Enabled", matterAcl.AclEnabled.ToString());

                    // Existing Id children are cleared before the allowed staff ids are added, so
                    // the new list replaces the old one. An empty AllowedStaffIds leaves no Id
                    // elements.
                    acl.Elements("Id").Remove();
                    foreach (var matterAclStaffId in matterAcl.AllowedStaffIds)
                    {
                        acl.Add(new XElement("Id", matterAclStaffId));
                    }

                    updatedMatters.Add(MatterListEntry.FromXml(matter));
                }
            }

            _sqliteMatterListRepo.AddToAllMatterList(updatedMatters);
            // Unlike the status and description updates, this also refreshes access-control rows,
            // since these entries carry the new ACL.
            _sqliteMatterAccessControlRepo.ReplaceMatterAccessControlListEntries(updatedMatters);
            list.Save(allMatterListFile);
            updatedMatters.ForEach(FireChangeNotification);
        }

        /// <summary>
        /// Single-entry path: card and access-control rows are replaced for the entry before the
        /// list table and the file are updated.
        /// </summary>
        private void AddToAllMatterList(MatterListEntry entry)
        {
            var matterListEntries = new List<MatterListEntry> {entry};
            this._sqliteMatterCardRepo.ReplaceMatterCardListEntries(matterListEntries);
            this._sqliteMatterAccessControlRepo.ReplaceMatterAccessControlListEntries(matterListEntries);
            this.AddToAllMatterList(matterListEntries);
        }

        /// <summary>
        /// SQLite rows are written before the file is read, so an exception there leaves the file
        /// unchanged. When no file exists, a new Matters root with ListName "All Matters" is
        /// started. Archived entries are removed by guid and the others are added or replaced, then
        /// LastBuildDate is stamped and the file is saved.
        /// </summary>
        public void AddToAllMatterList(List<MatterListEntry> entries)
        {
            this._sqliteMatterListRepo.AddToAllMatterList(entries);
            var list = File.Exists(allMatterListFile) 
                ? new AllMatterList(XmlFile.ExclusiveRead(this.allMatterListFile)) 
                : new AllMatterList(new XElement("Matters", new XAttribute("ListName", "All Matters")));
            
            foreach (var entry in entries)
            {
                if (entry.GetIsArchived())
                {
                    list.Remove(entry.MatterGuid);
                }
                else
                {
                    list.AddOrReplace(entry);
                }
            }

            list.LastBuildDate = DateTime.Now;
            list.Save(this.allMatterListFile);
        }

        private static readonly ILog _log = LogManager.GetLogger("FileMatterListRepository");
    }
}
