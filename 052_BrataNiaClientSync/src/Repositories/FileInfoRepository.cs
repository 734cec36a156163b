/*
 * Writes an info record as XML into the storage info folder. When the write reports success and
 * notification is requested, it queues a file-change message that lists the written path. Each
 * instance resolves its communicator from the shared object builder, and New returns a fresh
 * instance.
 */
using System.IO;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Common;
using BrataNia.Common.Xml;
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Repositories
{
    public class FileInfoRepository : IInfoRepository
    {
        private readonly INordeDorCommunicator _nordeDorCommunicator;

        public FileInfoRepository()
        {
            _nordeDorCommunicator = ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        private static string InfoFolder
        {
            get { return ContextManager.CurrentContext.Storage.InfoFolder; }
        }

        public void Save(Info info, bool notifyNordeDor = true)
        {
            Arguments.EnsureNotNull(info, "info");

            // The table id names the file, so table id 12 gives "12.xml", and saving the same
            // table again overwrites it.
            string infoFile = Path.Combine(InfoFolder, info.TableId + ".xml");
            if (!Directory.Exists(InfoFolder))
            {
                Directory.CreateDirectory(InfoFolder);
            }
            if (XmlFile.ExclusiveSave(info.Data, infoFile) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage{Action = Action.FileChange, FilePaths = new List<string>{infoFile}});
            }
        }

        public IRepository New()
        {
            return new FileInfoRepository();
        }
    }
}
