/*
 * Saves the named item list as "List.xml" in the current context's list folder. If ExclusiveSave
 * returns true and notification is requested, it enqueues one FileUpdateMessage for that path.
 */
using System.IO;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Xml;
using System.Collections.Generic;
using Action = BrataNia.Client.Sync.LeapMessages.Action;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileNamedItemRepository : INamedItemRepository
    {
        private readonly INordeDorCommunicator _nordeDorCommunicator;

        public FileNamedItemRepository()
        {
            // Resolved from the object builder when the repository is created; New() builds a
            // fresh instance that resolves it again.
            _nordeDorCommunicator = ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        private static string ListFolder
        {
            // Read from the current context on every access, so the target folder follows the
            // context at call time.
            get { return (ContextManager.CurrentContext.Storage.ListFolder); }
        }

        public void SaveNamedItemList(NamedItemList namedItemList, bool notifyNordeDor = true)
        {
            var filePath = Path.Combine(ListFolder, "List.xml");
            // Overwrites the whole list file; no message is sent when the save reports false.
            if (XmlFile.ExclusiveSave(namedItemList.Data, filePath) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = new List<string> { filePath }
                });
            }
        }

        // conform to IRepository factory
        public IRepository New()
        {
            return new FileNamedItemRepository();
        }
    }
}
