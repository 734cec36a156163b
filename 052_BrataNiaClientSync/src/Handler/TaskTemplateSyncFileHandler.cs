/*
 * Imports user-defined task lists from a sync file. Each TaskList element becomes a
 * UserDefinedTaskList and is saved immediately with the file's NotifyNordeDor flag.
 */
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using log4net;

namespace BrataNia.Client.Sync.Handler
{
    internal class TaskTemplateSyncFileHandler : SyncFileHandler
    {
        private readonly ITaskTemplateRepository _repo;

        public TaskTemplateSyncFileHandler() : this(null)
        {
        }

        public TaskTemplateSyncFileHandler(ITaskTemplateRepository repo) : base(SyncDataType.UserDefinedTaskList)
        {
            // Without an injected repository, one is resolved from the object builder container.
            _repo = repo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ITaskTemplateRepository>();
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            using (var xnReader = new XElementReader(file.SyncFileName, "TaskList"))
            {
                while (xnReader.Read())
                {
                    // Each list is saved as soon as it is read, so a failure part-way leaves
                    // earlier lists stored.
                    var taskTemplateList = new UserDefinedTaskList(xnReader.Current);
                    _repo.Save(taskTemplateList, file.NotifyNordeDor);
                }
            }
            LogManager.GetLogger("TaskTemplateSyncFileHandler").Debug(@"Task Templates OK");
        }
    }
}
