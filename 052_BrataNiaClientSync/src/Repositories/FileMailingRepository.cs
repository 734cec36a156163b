/*
 * Stores mailings as <MailingId>.xml files in a mailing folder and treats its Send subfolder as a
 * queue, taken oldest first by creation time. Save writes a file and, when the save succeeded and
 * notification is on, enqueues a FileChange message carrying the path. Callers take a mailing with
 * GetFromChangeQueue and then remove it or move it to Send/Poison. Files with bad names or
 * unparsable XML are poisoned automatically. The folder comes from the constructor or, when blank,
 * from the current context.
 */
using System;
using System.Collections.Generic;
using log4net;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using System.IO;
using System.Linq;
using System.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileMailingRepository : IMailingRepository
    {
        private readonly INordeDorCommunicator _nordeDorCommunicator;
        private readonly string _mailingFolder;
        private readonly log4net.ILog _log;

        public FileMailingRepository() : this(null, null)
        {
        }

        public FileMailingRepository(string mailingFolder, INordeDorCommunicator nordeDorCommunicator)
        {
            _mailingFolder = mailingFolder;
            _log = LogManager.GetLogger(nameof(FileMailingRepository));
            // When no communicator is passed, one is resolved from the object builder.
            _nordeDorCommunicator = nordeDorCommunicator ?? ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        /// <summary>
        /// The file name comes from MailingId, so a mailing without a key is saved under the empty
        /// Guid's name. The notification is sent only when ExclusiveSave returns true and
        /// notifyNordeDor is set.
        /// </summary>
        public void Save(Mailing mailing, bool notifyNordeDor = true)
        {
            var filePath = Path.Combine(MailingFolder, mailing.MailingId + ".xml");
            if (XmlFile.ExclusiveSave(mailing.Data, filePath) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = LeapMessages.Action.FileChange,
                    FilePaths = new List<string> { filePath }
                });
            }
        }

        /// <summary>
        /// Creates Send if it is missing. A file named blank or "0" is moved to Poison, and the
        /// method recurses to the next oldest file, so one call can skip several bad files. An
        /// XmlException is logged, the file is poisoned, and the method returns null. Other
        /// exceptions propagate.
        /// </summary>
        public Mailing GetFromChangeQueue()
        {
            if (!Directory.Exists(SendFolder))
            {
                Directory.CreateDirectory(SendFolder);
            }
            string currentMessageFilePath = null;
            try
            {
                var directory = new DirectoryInfo(SendFolder);
                var fileInfo = directory.GetFiles("*.xml").OrderBy(f => f.CreationTime).FirstOrDefault();
                if (fileInfo == null)
                {
                    return null;
                }

                var fileName = Path.GetFileNameWithoutExtension(fileInfo.FullName);
                if (string.IsNullOrWhiteSpace(fileName) || fileName == "0")
                {
                    SaveToPoison(fileInfo.FullName);
                    return GetFromChangeQueue();
                }

                currentMessageFilePath = fileInfo.FullName;
                var xml = XmlFile.ExclusiveRead(fileInfo.FullName);

                return new Mailing(xml) { Filename = fileInfo.FullName };
            }
            catch (XmlException e)
            {
                _log.Error(e);
                if (!string.IsNullOrWhiteSpace(currentMessageFilePath))
                {
                    SaveToPoison(currentMessageFilePath);
                }
            }

            return null;
        }

        /// <summary>
        /// When Filename is not set, falls back to Send/&lt;MailingId&gt;.xml.
        /// </summary>
        public void MoveToPoisonQueue(Mailing mailing)
        {
            var fileName = mailing.Filename;
            if (string.IsNullOrWhiteSpace(fileName))
            {
                fileName = Path.Combine(SendFolder, mailing.MailingId + ".xml");
            }
            SaveToPoison(fileName);
        }

        public void RemoveFromChangeQueue(Mailing mailing)
        {
            FileHelper.TryDelete(mailing.Filename);
        }

        /// <summary>
        /// This returns a new mailing repository.
        /// </summary>
        public IRepository New()
        {
            // Keeps the same configured folder and communicator.
            return new FileMailingRepository(_mailingFolder, _nordeDorCommunicator);
        }

        /// <summary>
        /// Moves the file into Send/Poison under its own name. A same-named file already there is
        /// deleted first, since File.Move throws when the destination exists. A missing source file
        /// makes File.Move throw.
        /// </summary>
        private void SaveToPoison(string file)
        {
            var storageMatterSendFolder = Path.Combine(SendFolder, "Poison");

            if (!Directory.Exists(storageMatterSendFolder))
                Directory.CreateDirectory(storageMatterSendFolder);

            var fileName = Path.GetFileName(file);
            if (fileName == null)
            {
                return;
            }
            var destFile = Path.Combine(storageMatterSendFolder, fileName);
            if (File.Exists(destFile))
            {
                File.Delete(destFile);
            }
            File.Move(file, destFile);
        }

        private string SendFolder
        {
            get { return Path.Combine(MailingFolder, "Send"); }
        }
        private string MailingFolder
        {
            get
            {
                // A blank configured folder, not only a null one, falls back to the current
                // context on each access.
                return string.IsNullOrWhiteSpace(_mailingFolder) ? ContextManager.CurrentContext.Storage.MailingFolder : _mailingFolder;
            }
        }
    }
}
