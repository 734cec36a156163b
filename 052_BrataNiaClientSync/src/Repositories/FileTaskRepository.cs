/*
 * Manages task XML files under the storage task folder, with a "Send" subfolder acting as an
 * outgoing queue. Enqueue moves a task's file into Send, and GetFromChangeQueue returns the oldest
 * file there as a Task that carries its path. The caller then either removes that file with
 * RemoveFromChangeQueue or moves it out with MoveToPoisonQueue. GetTasks reads the task files at
 * the top of the task folder, and Save merges a task into a per-matter task list. Unreadable files
 * are set aside in Poison folders.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using log4net;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Configuration;
using Task = BrataNia.Client.Sync.Model.Task;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileTaskRepository: ITaskRepository
    {
        private readonly ILog _log;

        public FileTaskRepository()
        {
            _log = LogManager.GetLogger(GetType().Name);
        }

        #region ITaskCreationQueue implementation

        public Task GetFromChangeQueue()
        {
            string TaskChangeFolder = Path.Combine(ContextManager.CurrentContext.Storage.TaskFolder, "Send");
            // SendFolder() builds the same path as TaskChangeFolder, so with no Send folder there
            // is nothing queued.
            if (!Directory.Exists(SendFolder()))
            {
                return null;
            }
            var changeRequestFolder = new DirectoryInfo(TaskChangeFolder);

            FileInfo[] fileInfo = changeRequestFolder.GetFiles("*.xml");
            if (fileInfo.Length == 0)
                return null;

            // Files are taken oldest creation time first.
            IOrderedEnumerable<FileInfo> fileInfos = fileInfo.OrderBy(f => f.CreationTime);
            if (!fileInfos.Any())
                return null;

            // The read-only flag is cleared so the file can later be deleted or moved.
            if (fileInfos.First().IsReadOnly)
                fileInfos.First().IsReadOnly = false;

            var changeRequestFile = Path.Combine(TaskChangeFolder, fileInfos.First().Name);

            string xmlInString = Path.GetFileNameWithoutExtension(changeRequestFile);
            //This happened because of temporary file caused by backup flag in XmlFile.Save()
            if (string.IsNullOrWhiteSpace(xmlInString) || xmlInString == "0")
            {
                SaveToPoison(changeRequestFile);
                // The bad file has just been moved out of Send, so the recursive call sees the
                // next oldest file.
                return GetFromChangeQueue();
            }

            XElement taskChangeRequest;
            try
            {
                taskChangeRequest = XElement.Load(changeRequestFile);
            }
            catch (XmlException ex)
            {
                _log.Error(ex);
                SaveToPoison(changeRequestFile);

                return GetFromChangeQueue();
            }

            // The full path is kept on the Task so RemoveFromChangeQueue and MoveToPoisonQueue can
            // find the file again.
            return new Task(taskChangeRequest){Filename = changeRequestFile};
        }

        private static void SaveToPoison(string file)
        {
            string filename = Path.GetFileName(file);

            if (filename == null)
                return;

            // This Poison folder sits inside Send, while MoveToPoisonQueue and GetTasks use a
            // Poison folder directly under the task folder.
            string poisonFolder = Path.Combine(SendFolder(), "Poison");
            if (!Directory.Exists(poisonFolder))
            {
                Directory.CreateDirectory(poisonFolder);
            }

            string filePath = Path.Combine(poisonFolder, filename);

            // Nothing is caught here, so a failed copy or delete propagates out of
            // GetFromChangeQueue.
            File.Copy(file, filePath, true);
            File.Delete(file);
        }

        private static string SendFolder()
        {
            return Path.Combine(ContextManager.CurrentContext.Storage.TaskFolder, "Send");
        }

        private static void EnsureDirectories()
        {
            string root = ContextManager.CurrentContext.Storage.TaskFolder;
            string taskChangeFolder = Path.Combine(root, "Send");
            string poisonFolder = Path.Combine(root, "Poison");

            if (Directory.Exists(root))
                return;
            Directory.CreateDirectory(root);
            Directory.CreateDirectory(taskChangeFolder);
            Directory.CreateDirectory(poisonFolder);
        }

        public void RemoveFromChangeQueue(Task task)
        {
            if (string.IsNullOrWhiteSpace(task.Filename))
            {
                return;
            }

            string taskChangeFolder = Path.Combine(ContextManager.CurrentContext.Storage.TaskFolder, "Send");
            if (Path.GetFileName(task.Filename) == null)
            {
                throw new InvalidOperationException("file name for task is null");
            }
            // Only the file name part of Filename is used and rejoined with the Send folder.
            string filename = Path.Combine(taskChangeFolder, Path.GetFileName(task.Filename));

            _log.Debug("delete task from send folder " + task.TaskId);
            File.Delete(filename);
        }

        public void MoveToPoisonQueue(Task task)
        {
            try
            {
                // Get Poison directory
                string taskPoisonFolder = Path.Combine(ContextManager.CurrentContext.Storage.TaskFolder, "Poison");

                // Create TaskPoison folder if not exist
                Directory.CreateDirectory(taskPoisonFolder);

                if (Path.GetFileName(task.Filename) == null)
                {
                    throw new InvalidOperationException("task has no file name " + task.Filename);
                }

                // The task's in-memory Data is written out instead of copying the file, and then
                // the original is deleted. Any exception is logged and swallowed, which leaves the
                // original in place if the delete was not reached.
                var filename = Path.Combine(taskPoisonFolder, Path.GetFileName(task.Filename) ?? string.Empty);

                // Save into TaskPoison directory
                task.Data.Save(filename);

                // Remove it from changeset queue
                File.Delete(task.Filename);
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        public IRepository New()
        {
            return new FileTaskRepository();
        }
        #endregion


        #region ITaskRepository
        public void Save(Task task)
        {
            // MatterId 42 gives "42_TaskList.xml", one file per matter.
            var taskListFile = Path.Combine(ContextManager.CurrentContext.Storage.MatterFolder, task.MatterId + "_TaskList.xml");

            if (File.Exists(taskListFile))
            {
                var changedTask = XmlFile.ExclusiveRead(taskListFile);

                // An existing Task element with this TaskId is removed before the data is
                // appended, so saving a task again replaces its entry.
                var taskXml = XmlHelper.Find(changedTask, string.Format("Task[TaskId='{0}']", task.TaskId));
                if (taskXml != null)
                    taskXml.Remove();

                changedTask.Add(task.Data);

                XmlFile.ExclusiveSave(changedTask, taskListFile);
            }
            else
            {
                var createdTask = new XElement("Tasks", task.Data);
                XmlFile.ExclusiveSave(createdTask, taskListFile);
            }
        }

        public IEnumerable<Task> GetTasks()
        {
            var tasks = new List<Task>();
            var td = new DirectoryInfo(ContextManager.CurrentContext.Storage.TaskFolder);
            // Only top-level files are listed, so the Send and Poison contents are not returned.
            foreach (var f in td.GetFiles("*.xml").OrderBy(f => f.CreationTime))
            {
                try
                {
                    tasks.Add(new Task(XmlFile.ExclusiveRead(f.FullName)) { Filename = f.FullName});
                }
                catch (XmlException ex)
                {
                    _log.Error(ex);
                    var poisonFolder = Path.Combine(ContextManager.CurrentContext.Storage.TaskFolder, "Poison");
                    Directory.CreateDirectory(poisonFolder);
                    // A file that fails to parse is moved into TaskFolder/Poison and left out of
                    // the result, and the loop goes on to the next file.
                    f.MoveTo(Path.Combine(poisonFolder, f.Name));
                }
            }
            return tasks;
        }

        public void Enqueue(Task task)
        {
            var filename = Path.GetFileName(task.Filename);
            if (filename == null)
            {
                return;
            }
            var targetFilename = Path.Combine(Path.Combine(ContextManager.CurrentContext.Storage.TaskFolder, "Send"), filename);

            // An older queued file of the same name is deleted first, then the task's current
            // file, and only then is the data written into Send.
            if (File.Exists(targetFilename))
            {
                FileHelper.TryDelete(targetFilename);
            }

            FileHelper.TryDelete(task.Filename);

            XmlFile.ExclusiveSave(task.Data, targetFilename);
        }
        #endregion
    }
}
