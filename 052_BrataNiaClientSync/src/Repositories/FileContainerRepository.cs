/*
 * Stores containers as XML files named after their id in the current context's container folder,
 * and serves a change queue of container files from its Send subfolder. A successful save can
 * enqueue a FileChange message carrying the written path on the communicator taken from the object
 * builder. GetFromChangeQueue returns the oldest queued file as a Container carrying its path. The
 * caller then removes it with RemoveFromChangeQueue or sets it aside with MoveToPoisonQueue. Badly
 * named or unparsable files are moved to Send\Poison while dequeuing, so they do not block the
 * queue.
 */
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
    internal class FileContainerRepository : IContainerRepository
    {
        private readonly ILog _log;

        const string ContainerFileNamePattern = @"^[A-Fa-f0-9]{8}(?:-[A-Fa-f0-9]{4}){3}-[A-Fa-f0-9]{12}\.xml";
        private readonly INordeDorCommunicator _nordeDorCommunicator;

        public FileContainerRepository()
        {
            _log = LogManager.GetLogger("FileContainerRepository");
            _nordeDorCommunicator = Helper.ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        /// <summary>
        /// The notification is sent only when ExclusiveSave reports success and notifyNordeDor is
        /// true, so a failed write is never announced.
        /// </summary>
        public void Save(Container container, bool notifyNordeDor = true)
        {
            string containerFilePath = Path.Combine(ContextManager.CurrentContext.Storage.ContainerFolder,
                container.ContainerId + ".xml");
            if (XmlFile.ExclusiveSave(container.Data, containerFilePath)) {
                if (notifyNordeDor) {
                    _nordeDorCommunicator.Enqueue(new FileUpdateMessage() {
                        Action = LeapMessages.Action.FileChange,
                        FilePaths = new List<string>() { containerFilePath }
                    });
                }
            }
        }

        /// <summary>
        /// Works like Save, but the file is named after PrecedentId instead of a container id.
        /// </summary>
        public void SaveStandardContainer(StandardContainer standardContainer, bool notifyNordeDor = true)
        {
            string containerFilePath = Path.Combine(ContextManager.CurrentContext.Storage.ContainerFolder,
                standardContainer.PrecedentId + ".xml");
            if (XmlFile.ExclusiveSave(standardContainer.Data, containerFilePath))
            {
                if (notifyNordeDor)
                {
                    _nordeDorCommunicator.Enqueue(new FileUpdateMessage()
                    {
                        Action = LeapMessages.Action.FileChange,
                        FilePaths = new List<string>() { containerFilePath }
                    });
                }
            }
        }

        public IRepository New()
        {
            return new FileContainerRepository();
        }

        public void MoveToPoisonQueue(Guid containerId)
        {
            SaveToPoison(Path.Combine(SendFolder, containerId + ".xml"));
        }

        /// <summary>
        /// Creates Send\Poison if needed and deletes any same-named file there first, because
        /// File.Move throws when the destination exists.
        /// </summary>
        private static void SaveToPoison(string file)
        {
            var poisonFolder = Path.Combine(SendFolder, "Poison");
            if (!Directory.Exists(poisonFolder)) {
                Directory.CreateDirectory(poisonFolder);
            }
            string fileName = Path.GetFileName(file);
            if (fileName == null) {
                return;
            }
            string destFile = Path.Combine(poisonFolder, fileName);
            if (File.Exists(destFile)) {
                File.Delete(destFile);
            }
            File.Move(file, destFile);
        }

        private static string ContainerFolder {
            get { return ContextManager.CurrentContext.Storage.ContainerFolder; }
        }

        private static string SendFolder {
            get { return Path.Combine(ContainerFolder, "Send"); }
        }

        public Container GetFromChangeQueue()
        {
            if (!Directory.Exists(SendFolder)) {
                return null;
            }
            string file = null;
            try {
                var dirInfo = new DirectoryInfo(SendFolder);
                // Only *.xml files are considered, oldest creation time first; the Poison
                // subfolder is not a file and is skipped.
                var firstInfo = (from f in dirInfo.GetFiles("*.xml")
                                 orderby f.CreationTime
                                 select f).FirstOrDefault();
                if (firstInfo == null)
                    return null;
                string fileName = Path.GetFileNameWithoutExtension(firstInfo.FullName);
                // A blank name or 0.xml is poisoned and the method calls itself again. Because
                // that file has left Send, the next call sees the next oldest: with 0.xml created
                // before a.xml, the first pass moves 0.xml and the second returns a.xml.
                if (string.IsNullOrWhiteSpace(fileName) || fileName == "0")
                {
                    SaveToPoison(firstInfo.FullName);
                    return GetFromChangeQueue(); // test next candidate
                }
                file = firstInfo.FullName;
                return new Container(XmlFile.ExclusiveRead(firstInfo.FullName)) { FileName = firstInfo.FullName };
            } catch (XmlException xmlException) {
                _log.Error(xmlException);
                SaveToPoison(file);
            }
            return null;
        }

        public void RemoveFromChangeQueue(Container container)
        {
            // Only the file name part of container.FileName is used, re-rooted in the current Send
            // folder. The read-only flag is cleared first so the deletion is not refused.
            string file = Path.GetFileName(container.FileName);
            if (file == null) {
                _log.Error("cannot resolve container file name for container " + container.ContainerId);
                return;
            }
            string destFile = Path.Combine(SendFolder, file);
            var fileInfo = new FileInfo(destFile);
            if (fileInfo.IsReadOnly)
                fileInfo.IsReadOnly = false;
            FileHelper.TryDelete(destFile);
            _log.Debug("delete container from send folder " + container.ContainerId);
        }
    }
}
