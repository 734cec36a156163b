/*
 * Syncs recurring matters queued in the repository's change queue. It provides the
 * AbstractSyncTask hooks: GetNext reads the next queued item and TrySync sends it through
 * ISyncDataService. On success the matter is removed from the change queue; on failure it is
 * logged and moved to the poison queue.
 */
namespace BrataNia.Client.Sync.Tasks
{
    using Model;
    using Repositories;
    using Services;
    using System.Xml.Linq;
    using BrataNia.Client.Sync.Helper;

    internal class SyncRecurringMatterTask : AbstractSyncTask<XElement>
    {
        private readonly IRecurringMatterRepository _repository;
        private readonly ISyncDataService _dataService;

        public SyncRecurringMatterTask(IRecurringMatterRepository repository, ISyncDataService dataService)
            : base("SyncRecurringMatterTask")
        {
            // Null arguments fall back to the ObjectBuilderFactory container; the parameterless
            // constructor passes nulls, so both dependencies come from there.
            _repository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IRecurringMatterRepository>();
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
        }

        public SyncRecurringMatterTask()
            : this(null, null)
        {
        }

        protected override BaseData<XElement> GetNext()
        {
            return _repository.GetFromChangeQueue();
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            // A direct cast: an item that is not a RecurringMatter throws InvalidCastException
            // instead of being skipped.
            var matter = (RecurringMatter)data;
            _repository.RemoveFromChangeQueue(matter);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var matter = (RecurringMatter)data;
            Log.Error("sync recurring matter " + matter.RecurringMatterId + " failed. move to poison");
            _repository.MoveToPoisonQueue(matter);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            var matter = (RecurringMatter)data;
            _dataService.SyncRecurringMatter(matter);
        }
    }
}
