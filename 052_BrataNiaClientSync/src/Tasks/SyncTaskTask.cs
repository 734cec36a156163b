/*
 * Syncs queued tasks, sending each one either to the super diary client or to ISyncDataService
 * depending on its XML. Super diary tasks can be removed from a matter, deleted, or created or
 * updated, chosen in that order. Other tasks go through SyncTask. The queue handling follows the
 * same pattern as the other sync tasks: removal from the change queue on success and a move to the
 * poison queue on failure.
 */
namespace BrataNia.Client.Sync.Tasks
{
    using System.Runtime.CompilerServices;
    using Leap.Common.XmlHelper;
    using Model;
    using BrataNia.Client.Sync.Configuration;
    using BrataNia.Client.Sync.Repositories;
    using BrataNia.Client.Sync.Services;
    using BrataNia.Client.Sync.Helper;
    using BrataNia.SuperDiary;
    using BrataNia.SuperDiary.Models;
    using System;
    using System.Xml.Linq;
    using log4net;

    internal class SyncTaskTask : AbstractSyncTask<XElement>
    {
        private readonly ITaskRepository _taskRepository;

        private readonly ISuperDiaryClient _superDiaryClient;

        private readonly ISyncDataService _dataService;

        private readonly ILog _log;

        private readonly ICommonLeapDataRepository _commonRepo;

        public SyncTaskTask()
            : this(null, null, null, null)
        {
        }

        public SyncTaskTask(ITaskRepository taskRepository, ICommonLeapDataRepository commonRepo, ISuperDiaryClient superDiaryClient, ISyncDataService dataService)
            : base("SyncTaskTask")
        {
            _taskRepository = taskRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ITaskRepository>();
            _commonRepo = commonRepo ?? new FileCommonLeapDataRepository();
            _superDiaryClient = superDiaryClient ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISuperDiaryClient>();
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
            // A separate logger named after the runtime type, used for debug tracing alongside the
            // base class's Log.
            _log = LogManager.GetLogger(GetType().Name);
        }

        protected override BaseData<XElement> GetNext()
        {
            return _taskRepository.GetFromChangeQueue();
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var task = (Task)data;
            _taskRepository.RemoveFromChangeQueue(task);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var task = (Task)data;
            Log.Error("sync task " + task.TaskId + " failed. move to poison");
            _taskRepository.MoveToPoisonQueue(task);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // Routing decision: a task with a SuperDiaryTaskId element or a parsable Action never
            // reaches _dataService.
            if (IsSuperDiaryTask(data.Data))
            {
                // When Action is present it takes priority over DeleteCode; Remove_From_Matter is
                // the only action handled, and any other value throws NotSupportedException.
                var action = data.Data.GetEnumOptional<SuperDiaryAction?>("Action");
                if (action != null)
                {
                    if (action == SuperDiaryAction.Remove_From_Matter)
                    {
                        // Async client calls are blocked on with GetAwaiter().GetResult(), so a
                        // failure surfaces as the original exception rather than an
                        // AggregateException.
                        _superDiaryClient.RemoveTaskFromMatterAsync(
                            ContextManager.CurrentContext.Token.Token,
                            data.Data.Get<Guid>("TaskId")).GetAwaiter().GetResult();
                        return;
                    }
                    throw new NotSupportedException(action.ToString());
                }

                // Example: XML with a SuperDiaryTaskId element and DeleteCode 1 but no Action
                // reaches this branch and deletes the task. With DeleteCode 0 it falls through to
                // create or update.
                if (data.Data.Get<int>("DeleteCode") != 0)
                {
                    _superDiaryClient.DeleteTaskAsync(
                        ContextManager.CurrentContext.Token.Token,
                        data.Data.Get<Guid>("TaskId")).GetAwaiter().GetResult();
                    return;
                }

                // The full task XML is mapped onto a SuperDiaryTask for the create-or-update call.
                var taskData = new SuperDiaryTask();
                taskData.FromXml(data.Data);

                _superDiaryClient.CreateOrUpdateTaskAsync(ContextManager.CurrentContext.Token.Token, taskData)
                    .GetAwaiter().GetResult();
                return;
            }
            var task = (Task)data;
            _log.Debug("TrySync tsak " + task.TaskId);
            _dataService.SyncTask(task);
        }

        /// <summary>
        /// Either marker is enough; the Action check repeats the parse TrySync does when choosing a
        /// branch.
        /// </summary>
        private static bool IsSuperDiaryTask(XElement taskXml)
        {
            return taskXml.Element("SuperDiaryTaskId") != null
                   || taskXml.GetEnumOptional<SuperDiaryAction?>("Action") != null;
        }
    }
}
