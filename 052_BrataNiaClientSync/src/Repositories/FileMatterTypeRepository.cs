/*
 * Saves matter type data as XML files in the current context's matter type folder: the category
 * list, the type list, the provider list, the critical date list and one file per matter type.
 * Saves of the category, critical date and type lists, and single-entry updates of the type list,
 * enqueue a FileUpdateMessage when ExclusiveSave returns true and notification is requested.
 * Provider list and matter type saves never notify.
 */
using System.IO;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common;
using BrataNia.Common.Xml;
using System.Collections.Generic;
using Action = BrataNia.Client.Sync.LeapMessages.Action;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileMatterTypeRepository : IMatterTypeRepository
    {
        /// <summary>
        /// Fixed names of the shared list files inside the matter type folder; they are public so
        /// other code can build the same paths.
        /// </summary>
        public static readonly string MatterCategoryListFileName = @"MatterCategoryList.xml";
        public static readonly string MatterTypeListFileName = @"MatterTypeList.xml";
        public static readonly string ProviderListFileName = @"ProviderList.xml";
        public static readonly string CriticalDateListFileName = @"CriticalDateList.xml";

        private readonly INordeDorCommunicator _nordeDorCommunicator;

        public FileMatterTypeRepository()
        {
            // Resolved once per instance; New() resolves it again for each new repository.
            _nordeDorCommunicator = ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        private static string MatterTypeFolder
        {
            // Read from the current context on every access, so paths follow the context at call
            // time.
            get { return (ContextManager.CurrentContext.Storage.MatterTypeFolder); }
        }

        public void SaveMatterCategoryList(MatterCategoryList matterCategoryList, bool notifyNordeDor = true)
        {
            Arguments.EnsureNotNull(matterCategoryList, "matterCategoryList");
            var filePath = Path.Combine(MatterTypeFolder, MatterCategoryListFileName);
            if (XmlFile.ExclusiveSave(matterCategoryList.Data, filePath) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = new List<string> { filePath }
                });
            }
        }

        public void SaveCriticalDateList(CriticalDateList criticalDateList, bool notifyNordeDor = true)
        {
            Arguments.EnsureNotNull(criticalDateList, "criticalDateList");
            var filePath = Path.Combine(MatterTypeFolder, CriticalDateListFileName);
            if (XmlFile.ExclusiveSave(criticalDateList.Data, filePath) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = new List<string> { filePath }
                });
            }
        }

        public void SaveMatterTypeList(MatterTypeList matterTypeList, bool notifyNordeDor = true)
        {
            var filePath = Path.Combine(MatterTypeFolder, MatterTypeListFileName);
            if (XmlFile.ExclusiveSave(matterTypeList.Data, filePath) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = new List<string> { filePath }
                });
            }
        }

        /// <summary>
        /// Unlike the other list saves, this one takes no notify flag and enqueues no message.
        /// </summary>
        public void SaveProviderList(ProviderList providerList)
        {
            Arguments.EnsureNotNull(providerList, "providerList");
            var filePath = Path.Combine(MatterTypeFolder, ProviderListFileName);
            XmlFile.ExclusiveSave(providerList.Data, filePath);
        }

        public void Save(MatterType matterType)
        {
            Arguments.EnsureNotNull(matterType, "matterType");
            // Each matter type gets its own file named "<MatterTypeId>.xml".
            var filePath = Path.Combine(MatterTypeFolder, matterType.MatterTypeId + ".xml");
            XmlFile.ExclusiveSave(matterType.Data, filePath);
        }

        public void SaveOrUpdateMatterTypeListEntry(MatterTypeListEntry entry, bool notifyNordeDor = true)
        {
            var filePath = Path.Combine(MatterTypeFolder, MatterTypeListFileName);
            // Returns without writing when the type list file is missing, so an entry update never
            // creates the list.
            if (!File.Exists(filePath)) return;
            var matterTypeList = new MatterTypeList(System.Xml.Linq.XElement.Load(filePath));
            // The whole list is loaded, the entry is added or replaced, and the full list is
            // written back.
            matterTypeList.AddOrReplace(entry);

            if (XmlFile.ExclusiveSave(matterTypeList.Data, filePath) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = new List<string> { Path.Combine(MatterTypeFolder, MatterTypeListFileName) }
                });
            }
        }

        // conform to IRepository factory
        public IRepository New()
        {
            return new FileMatterTypeRepository();
        }
    }
}
