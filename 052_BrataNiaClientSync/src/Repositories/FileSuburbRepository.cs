/*
 * Writes the suburb list to SuburbList.xml in a suburb folder. When the save succeeds and
 * notification is requested, it enqueues a file-change message for that path. The folder and the
 * communicator can be injected. When either is null, it falls back to the current context's suburb
 * folder or to the object builder's communicator.
 */
using System.Collections.Generic;
using System.IO;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileSuburbRepository : ISuburbRepository
    {
        private readonly string _suburbFolderPassedInConstructor;

        private readonly INordeDorCommunicator _nordeDorCommunicator;

        public FileSuburbRepository() : this(null, null) {}

        public FileSuburbRepository(string suburbFolder, INordeDorCommunicator nordeDorCommunicator)
        {
            _suburbFolderPassedInConstructor = suburbFolder;
            _nordeDorCommunicator = nordeDorCommunicator ?? ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        /// <summary>
        /// An injected folder takes precedence. Otherwise the context is read on every access.
        /// </summary>
        private string SuburbFolder => _suburbFolderPassedInConstructor ?? ContextManager.CurrentContext.Storage.SuburbFolder;

        public void SaveSuburbList(SuburbList suburbs, bool notifyNordeDor = true)
        {
            var fileName = Path.Combine(SuburbFolder, "SuburbList.xml");
            if (suburbs.Data.ExclusiveSave(fileName) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = Action.FileChange,
                    FilePaths = new List<string> { fileName }
                });
            }
        }

        /// <summary>
        /// The copy uses the parameterless constructor, so an injected folder and communicator are
        /// not carried over.
        /// </summary>
        public IRepository New()
        {
            return new FileSuburbRepository();
        }
    }
}
