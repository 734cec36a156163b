/*
 * Sends custom precedents from their change queue through the sync data service. GetNext yields
 * the next queued custom precedent and TrySync passes it to SyncCustomPrecedent. OnSuccess takes
 * it off the change queue, and OnFailure logs its CustomPrecedentGuid and moves it to the poison
 * queue by that Guid.
 */
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Client.Sync.Helper;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Tasks
{
    internal class SyncCustomPrecedentTask : AbstractSyncTask<XElement>
    {
        private readonly ICustomPrecedentRepository _repository;
        private readonly ISyncDataService _dataService;

        /// <summary>
        /// Passing nulls makes the repository and the data service both come from the object
        /// builder.
        /// </summary>
        public SyncCustomPrecedentTask() : this(null,null)
        {
        }

        public SyncCustomPrecedentTask(ICustomPrecedentRepository repository, ISyncDataService dataService) : base("SyncCustomPrecedentTask")
        {
            _repository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ICustomPrecedentRepository>();
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
        }


        protected override BaseData<XElement> GetNext()
        {
            return (_repository.GetFromChangeQueue());
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var customPrecedent = (CustomPrecedent) data;
            _repository.RemoveFromChangeQueue(customPrecedent);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var customPrecedent = (CustomPrecedent) data;
            Log.Error("sync custom precedent " + customPrecedent.CustomPrecedentGuid + " failed. move to poison");
            // The item is poisoned by CustomPrecedentGuid alone, whereas OnSuccess hands the
            // repository the whole object.
            _repository.MoveToPoisonQueue(customPrecedent.CustomPrecedentGuid);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // The hard cast expects a CustomPrecedent from GetNext; any other type throws
            // InvalidCastException before the data service is called.
            var customPrecedent = (CustomPrecedent) data;
            _dataService.SyncCustomPrecedent(customPrecedent);
        }
    }
}
