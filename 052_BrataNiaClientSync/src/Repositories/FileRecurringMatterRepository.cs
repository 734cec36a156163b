/*
 * Stores recurring matters as <RecurringMatterId>.xml files in a recurring matter folder and
 * treats its Send subfolder as a queue, taken oldest first by creation time. Save writes a file
 * and, when it succeeded and notification is on, enqueues a FileChange message with the path.
 * Callers take an item with GetFromChangeQueue and then remove it or move it to Send/Poison. Badly
 * named or unparsable files are poisoned automatically. The folder comes from the constructor or,
 * when blank, from the current context.
 */
using log4net;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileRecurringMatterRepository : IRecurringMatterRepository
    {
        private readonly INordeDorCommunicator _nordeDorCommunicator;
        private readonly string _recurringMatterFolder;
        private readonly log4net.ILog _log;

        public FileRecurringMatterRepository() : this(null, null)
        {
        }

        public FileRecurringMatterRepository(INordeDorCommunicator nordeDorCommunicator, string recurringMatterFolder)
        {
            // The communicator is the first constructor argument here, and the folder is the
            // second. When no communicator is passed, one is resolved from the object builder.
            _nordeDorCommunicator = nordeDorCommunicator ?? ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
            _recurringMatterFolder = recurringMatterFolder;
            _log = LogManager.GetLogger(nameof(FileRecurringMatterRepository));
        }

        /// <summary>
        /// The notification goes out only when ExclusiveSave returns true and notifyNordeDor is
        /// set.
        /// </summary>
        public void Save(RecurringMatter recurringMatter, bool notifyNordeDor = true)
        {
            var filePath = Path.Combine(RecurringMatterFolder, recurringMatter.RecurringMatterId + ".xml");
            if (XmlFile.ExclusiveSave(recurringMatter.Data, filePath) && notifyNordeDor)
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = LeapMessages.Action.FileChange,
                    FilePaths = new List<string> { filePath }
                });
            }
        }

        /// <summary>
        /// Creates Send if it is missing and returns null when it holds no .xml files.
        /// </summary>
        public RecurringMatter GetFromChangeQueue()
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
                if (fileInfo ==null)
                {
                    return null;
                }

                var fileName = Path.GetFileNameWithoutExtension(fileInfo.FullName);
                // A file named blank or "0" is poisoned, and the method recurses to the next
                // oldest file, so one call can skip several such files.
                if (string.IsNullOrWhiteSpace(fileName) || fileName == "0")
                {
                    SaveToPoison(fileInfo.FullName);
                    return GetFromChangeQueue();
                }

                currentMessageFilePath = fileInfo.FullName;
                var xml = XmlFile.ExclusiveRead(fileInfo.FullName);

                return new RecurringMatter(xml) { Filename = fileInfo.FullName };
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

        public void RemoveFromChangeQueue(RecurringMatter recurringMatter)
        {
            FileHelper.TryDelete(recurringMatter.Filename);
        }

        /// <summary>
        /// When Filename is not set, falls back to Send/&lt;RecurringMatterId&gt;.xml.
        /// </summary>
        public void MoveToPoisonQueue(RecurringMatter recurringMatter)
        {
            var fileName = recurringMatter.Filename;
            if (string.IsNullOrWhiteSpace(fileName))
            {
                fileName = Path.Combine(SendFolder, recurringMatter.RecurringMatterId + ".xml");
            }
            SaveToPoison(fileName);
        }

        /// <summary>
        /// Builds a default instance, so the new repository drops this one's configured folder and
        /// communicator and resolves both again.
        /// </summary>
        public IRepository New()
        {
            return new FileRecurringMatterRepository();
        }

        private string RecurringMatterFolder
        {
            get
            {
                // A blank configured folder falls back to the current context on every access.
                return string.IsNullOrWhiteSpace(_recurringMatterFolder)
                           ? ContextManager.CurrentContext.Storage.RecurringMatterFolder : _recurringMatterFolder;
            }
        }

        private string SendFolder
        {
            get { return Path.Combine(RecurringMatterFolder, "Send"); }
        }

        /// <summary>
        /// A same-named file already in Poison is deleted first, since File.Move throws when the
        /// destination exists. A missing source file makes File.Move throw.
        /// </summary>
        private void SaveToPoison(string file)
        {
            var sendFolder = Path.Combine(SendFolder, "Poison");

            if (!Directory.Exists(sendFolder))
                Directory.CreateDirectory(sendFolder);

            var fileName = Path.GetFileName(file);
            if (fileName == null) return;
            var destFile = Path.Combine(sendFolder, fileName);
            if (File.Exists(destFile))
            {
                File.Delete(destFile);
            }
            File.Move(file, destFile);
        }
    }
}
