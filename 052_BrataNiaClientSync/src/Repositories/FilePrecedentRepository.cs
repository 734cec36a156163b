/*
 * Persists precedent data as XML files in the storage precedents folder. After a write that
 * reports a change, it queues a file-change message naming the written paths. Fixed names hold the
 * version snapshot list, the profile list and the word bill list, per-profile lists use
 * "List{profile id}.xml", and single precedents use their key. Most saves take a notifyNordeDor
 * flag. SavePrecedent and RemovePrecedentProfilesFromList notify whenever their save succeeds, and
 * RemovePrecedentProfiles only deletes files and returns their paths without notifying.
 */
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Common.Xml;
using Path = System.IO.Path;
using File = System.IO.File;
using System.Collections.Generic;
using System.Linq;
using BrataNia.Common.Utils;

namespace BrataNia.Client.Sync.Repositories
{
    public class FilePrecedentRepository: IPrecedentRepository
    {
        private readonly INordeDorCommunicator _nordeDorCommunicator;

        public FilePrecedentRepository()
        {
            _nordeDorCommunicator = ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }
        private static string PrecedentsFolder
        {
            get { return ContextManager.CurrentContext.Storage.PrecedentsFolder; }
        }

        public void SavePrecedentVersionSnapshot(PrecedentVersionSnapshot precedentVersionSnapshot, bool notifyNordeDor = true)
        {
            var precedentVersionSnapshotListFile = Path.Combine(PrecedentsFolder, "PrecedentList.xml");
            // The snapshot's own Save decides whether anything was written, and only a true result
            // can trigger the message.
            if (precedentVersionSnapshot.Save(precedentVersionSnapshotListFile))
            {
                if (notifyNordeDor)
                    _nordeDorCommunicator.Enqueue(new FileUpdateMessage{Action = Action.FileChange, FilePaths = new List<string>{precedentVersionSnapshotListFile}});
            }
        }

        public void SaveProfilePrecedentLists(List<PrecedentList> precedentLists, bool notifyNordeDor = true)
        {
            // Collects only the lists whose Save returned true, so one message carries every
            // changed file, and none is sent when nothing changed.
            var updatedListFiles = new List<string>();

            foreach (var precedentList in precedentLists)
            {
                // Profile id 7 gives "List7.xml", and RemovePrecedentProfiles builds the same name
                // when deleting.
                var listFilename = Path.Combine(PrecedentsFolder, "List"+ precedentList.ProfileId + ".xml");
                if (precedentList.Save(listFilename)) updatedListFiles.Add(listFilename);
            }

            if (updatedListFiles.Any() && notifyNordeDor)
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage{Action = Action.FileChange, FilePaths = updatedListFiles});
        }

        public void SavePrecedentProfile(PrecedentProfile precedentProfile, bool notifyNordeDor = true)
        {
            var profileList = Path.Combine(PrecedentsFolder, "PrecedentProfileList.xml");

            // Both branches build a profile list, merge the profile in with AddOrReplace, and save
            // the whole list back to the same file.
            if (File.Exists(profileList))
            {
                var profiles = new PrecedentProfileList(XmlFile.ExclusiveRead(profileList));

                profiles.AddOrReplace(precedentProfile);

                if (profiles.Save(profileList))
                {
                    if (notifyNordeDor)
                        _nordeDorCommunicator.Enqueue(new FileUpdateMessage{Action = Action.FileChange, FilePaths = new List<string>{profileList}});
                }
            }
            else
            {
                // With no existing file, the list starts from an empty "PrecedentProfiles" root
                // element.
                var profiles = new PrecedentProfileList(new System.Xml.Linq.XElement("PrecedentProfiles"));

                profiles.AddOrReplace(precedentProfile);

                if (profiles.Save(profileList))
                {
                    if (notifyNordeDor)
                        _nordeDorCommunicator.Enqueue(new FileUpdateMessage{Action = Action.FileChange, FilePaths = new List<string>{profileList}});
                }
            }
        }

        public void RemovePrecedentProfilesFromList(List<string> precedentProfileIds)
        {
            var profileListFile = Path.Combine(PrecedentsFolder, "PrecedentProfileList.xml");
            var precedentProfileListFile = new PrecedentProfileList(XmlFile.ExclusiveRead(profileListFile));

            // All ids are removed in memory before a single save, so one message covers the whole
            // batch.
            foreach (var precedentProfileId in precedentProfileIds)
            {
                precedentProfileListFile.Remove(precedentProfileId);
            }

            if (precedentProfileListFile.Save(profileListFile))
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage { Action = Action.FileChange, FilePaths = new List<string> { profileListFile } });
        }

        public List<string> RemovePrecedentProfiles(List<string> precedentProfileIds)
        {
            var removeFiles = new List<string>();
            foreach (var precedentProfileId in precedentProfileIds)
            {
                var precedentProfileFile = Path.Combine(PrecedentsFolder, "List" + precedentProfileId + ".xml");
                // A path is added only when the file existed and TryDelete reported success, so
                // the result lists just the files this call removed.
                if (File.Exists(precedentProfileFile) && FileHelper.TryDelete(precedentProfileFile))
                {
                    removeFiles.Add(precedentProfileFile);
                }
            }

            return removeFiles;
        }

        public void SavePrecedent(Precedent precedent)
        {
            // The precedent's key names the file, so saving a precedent with the same key
            // overwrites it.
            var precedentFile = Path.Combine(PrecedentsFolder, precedent.GetKey() + ".xml");

            if (XmlFile.ExclusiveSave(precedent.Data, precedentFile))
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage { Action = Action.FileChange, FilePaths = new List<string>{precedentFile} });
        }

        public void SaveWordBillList(WordBillList wordBillList, bool notifyNordeDor = true)
        {
            var wordBillListFile = Path.Combine(PrecedentsFolder, "WordBillList.xml");

            if (XmlFile.ExclusiveSave(wordBillList.Data, wordBillListFile))
            {
                if (notifyNordeDor)
                    _nordeDorCommunicator.Enqueue(new FileUpdateMessage { Action = Action.FileChange, FilePaths = new List<string> { wordBillListFile } });
            }
        }

        public IRepository New()
        {
            return new FilePrecedentRepository();
        }
    }
}
