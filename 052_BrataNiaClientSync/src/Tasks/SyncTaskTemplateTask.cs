/*
 * Syncs user-defined task lists from the template repository's change queue through
 * ISyncDataService. Each hook uses a safe cast to UserDefinedTaskList and returns silently for any
 * other item type. Such an item is therefore neither synced, removed from the change queue, nor
 * moved to the poison queue. Queue operations use TaskListId.
 */
namespace BrataNia.Client.Sync.Tasks
{
    using System.Xml.Linq;
    using Model;
    using Repositories;
    using Services;
    using BrataNia.Client.Sync.Helper;

    internal class SyncTaskTemplateTask : AbstractSyncTask<XElement>
    {
        private readonly ITaskTemplateRepository _repo;
        private readonly ISyncDataService _dataService;

        public SyncTaskTemplateTask(ITaskTemplateRepository repo, ISyncDataService dataService) : base("SyncTaskTemplate")
        {
            // Null arguments are resolved from the ObjectBuilderFactory container; the
            // parameterless constructor relies on this for both dependencies.
            _repo = repo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ITaskTemplateRepository>();
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
        }

        public SyncTaskTemplateTask() : this(null, null)
        {
        }

        protected override BaseData<XElement> GetNext()
        {
            return _repo.GetFromChangeQueue();
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var taskList = data as UserDefinedTaskList;
            if (taskList == null)
            {
                return;
            }
            // Removal is by TaskListId, so the queue entry is matched by its identifier rather
            // than by the object.
            _repo.RemoveFromChangeQueue(taskList.TaskListId);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var taskList = data as UserDefinedTaskList;
            if (taskList == null)
            {
                return;
            }
            Log.Error("sync TaskList " + taskList.TaskListId + " failed. move to poison");
            _repo.MoveToPoisonQueue(taskList.TaskListId);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // A non-matching item returns without error, so on this path no exception reaches
            // OnFailure.
            var taskList = data as UserDefinedTaskList;
            if (taskList == null)
            {
                return;
            }

            _dataService.SyncTaskTemplates(taskList);
        }
    }
}
