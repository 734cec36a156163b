/*
 * Keeps user-defined task lists as XML in a task template folder and runs a small queue over its
 * "Send" subfolder. Save writes a list as "{task list id}.xml" in the template folder and, if
 * notification is wanted, queues a file-change message after a successful write.
 * GetFromChangeQueue returns the oldest list file in Send. The caller then deletes it with
 * RemoveFromChangeQueue or moves it aside with MoveToPoisonQueue, and both of these locate the
 * file as "{id}.xml" in Send. The folder and communicator fall back to the storage context and the
 * shared object builder.
 */
using System;
using System.Xml;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Common.Xml;
using Path = System.IO.Path;
using File = System.IO.File;
using Directory = System.IO.Directory;
using DirectoryInfo = System.IO.DirectoryInfo;
using Action = BrataNia.Client.Sync.LeapMessages.Action;
using System.Linq;
using BrataNia.Common.Utils;
using System.Collections.Generic;
using log4net;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileTaskTemplateRepository : ITaskTemplateRepository
    {
        private readonly ILog _log;
        private readonly string _taskTemplateFolder;
        private readonly INordeDorCommunicator _nordeDorCommunicator;
        public FileTaskTemplateRepository() : this(null, null)
        {
        }

        public FileTaskTemplateRepository(string taskTemplateFolder, INordeDorCommunicator nordeDorCommunicator)
        {
            _taskTemplateFolder = taskTemplateFolder;
            _log = LogManager.GetLogger(GetType().Name);

            _nordeDorCommunicator = nordeDorCommunicator ?? ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        public void Save(UserDefinedTaskList taskList, bool notifyNordeDor = true)
        {
            var taskListFile = Path.Combine(TaskTemplatesFolder, taskList.TaskListId + ".xml");

            if (XmlFile.ExclusiveSave(taskList.Data, taskListFile))
            {
                if (notifyNordeDor)
                    _nordeDorCommunicator.Enqueue(new FileUpdateMessage { Action = Action.FileChange, FilePaths = new List<string> { taskListFile } });
            }
        }

        private string TaskTemplatesFolder
        {
            get
            {
                // Reading this property creates the folder if it is missing, so SendFolder and the
                // other paths built from it sit under an existing directory.
                var templateFolder = _taskTemplateFolder ?? ContextManager.CurrentContext.Storage.TaskTemplatesFolder;
                if (!Directory.Exists(templateFolder))
                {
                    Directory.CreateDirectory(templateFolder);
                }
                return templateFolder;
            }
        }

        private string SendFolder
        {
            get { return Path.Combine(TaskTemplatesFolder, "Send"); }
        }

        public UserDefinedTaskList GetFromChangeQueue()
        {
            if (!Directory.Exists(SendFolder))
                Directory.CreateDirectory(SendFolder);
            string taskListChangeFile = null;
            try
            {
                var di = new DirectoryInfo(SendFolder);
                // Taken oldest creation time first, and an empty queue returns null.
                var taskListChangeFileInfo = di.GetFiles("*.xml").OrderBy(f => f.CreationTime).Take(1).FirstOrDefault();
                if (taskListChangeFileInfo == null)
                    return null;

                // The path is recorded before the read so the catch block knows which file to
                // poison.
                taskListChangeFile = taskListChangeFileInfo.FullName;

                string xmlInString = Path.GetFileNameWithoutExtension(taskListChangeFileInfo.FullName);
                //This happened because of temporary file caused by backup flag in XmlFile.Save()
                if (string.IsNullOrWhiteSpace(xmlInString) || xmlInString == "0")
                {
                    SaveToPoison(taskListChangeFileInfo.FullName);
                    // The bad file has been moved out of Send, so the recursive call looks at the
                    // next oldest file.
                    return GetFromChangeQueue();
                }

                var taskListChange = new UserDefinedTaskList(XmlFile.ExclusiveRead(taskListChangeFileInfo.FullName));
                _log.Debug("upload task list" + taskListChangeFileInfo.Name);

                return taskListChange;
            }
            catch (XmlException ex)
            {
                _log.Error(ex);
                // A parse failure poisons the file and returns null, without going on to the next
                // queued file.
                SaveToPoison(taskListChangeFile);
            }
            return null;
        }

        public void RemoveFromChangeQueue(Guid id)
        {
            FileHelper.TryDelete(Path.Combine(SendFolder, id + ".xml"));
        }

        public void MoveToPoisonQueue(Guid id)
        {
            var filePath = Path.Combine(SendFolder, id + ".xml");
            SaveToPoison(filePath);
        }

        private void SaveToPoison(string file)
        {
            string poisonFolder = Path.Combine(SendFolder, "Poison");
            if (!Directory.Exists(poisonFolder))
            {
                Directory.CreateDirectory(poisonFolder);
            }

            string filename = Path.GetFileName(file);

            if (filename == null)
                return;

            string filePath = Path.Combine(poisonFolder, filename);
            // File.Move fails when the destination already exists, so an earlier poisoned file of
            // the same name is deleted first.
            if (File.Exists(filePath))
            {
                File.Delete(filePath);
            }
            File.Move(file, filePath);
        }

        public IRepository New()
        {
            return new FileTaskTemplateRepository();
        }
    }
}
