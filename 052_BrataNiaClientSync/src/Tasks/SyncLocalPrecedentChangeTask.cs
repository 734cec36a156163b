/*
 * Sends local precedent changes from their change queue through the sync data service. GetNext
 * yields the next queued change, and TrySync logs its BasePrecedentId at debug level before
 * passing it to SyncLocalPrecedentChange. OnSuccess removes the change from the queue, and
 * OnFailure logs the BasePrecedentId as an error and moves the whole change to the poison queue.
 */
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Services;
using BrataNia.Client.Sync.Helper;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Tasks
{
    internal class SyncLocalPrecedentChangeTask : AbstractSyncTask<XElement>
    {
        private readonly ILocalPrecedentChangeRepository _localPrecedentChangeRepository;
        private readonly ISyncDataService _dataService;

        /// <summary>
        /// Passing nulls makes the repository and the data service come from the object builder.
        /// </summary>
        public SyncLocalPrecedentChangeTask() : this(null,null)
        {
        }

        public SyncLocalPrecedentChangeTask(ILocalPrecedentChangeRepository localPrecedentChangeRepository, ISyncDataService dataService) : base("SyncLocalPrecedentChangeTask")
        {
            _localPrecedentChangeRepository = localPrecedentChangeRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ILocalPrecedentChangeRepository>();
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
       }


        protected override BaseData<XElement> GetNext()
        {
            return (_localPrecedentChangeRepository.GetFromChangeQueue());
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var localPrecedentChange = (LocalPrecedentChange) data;
            _localPrecedentChangeRepository.RemoveFromChangeQueue(localPrecedentChange);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var localPrecedentChange = (LocalPrecedentChange) data;
            // Both the error log and the debug log in TrySync identify the item by
            // BasePrecedentId, so a failure can be matched to its attempt.
            Log.Error("sync local precedent change " + localPrecedentChange.BasePrecedentId + " failed. move to poison");
            _localPrecedentChangeRepository.MoveToPoisonQueue(localPrecedentChange);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // The hard cast expects a LocalPrecedentChange; any other item type throws
            // InvalidCastException before the debug log is written.
            var localPrecedentChange = (LocalPrecedentChange) data;
            Log.Debug("TrySync local precedent change " + localPrecedentChange.BasePrecedentId);
            _dataService.SyncLocalPrecedentChange(localPrecedentChange);
        }
    }
}
