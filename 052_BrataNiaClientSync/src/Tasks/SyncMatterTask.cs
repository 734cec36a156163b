/*
 * Sends matters from the matter change queue through the sync data service. GetNext yields the
 * next queued matter and TrySync passes it to SyncMatter. OnSuccess removes it from the change
 * queue, and OnFailure logs its MatterGuid and moves it to the poison queue by that Guid.
 */
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Client.Sync.Helper;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Tasks
{
    public class SyncMatterTask : AbstractSyncTask<XElement>
    {
        private readonly IMatterRepository _matterRepository;
        private readonly ISyncDataService _dataService;

        /// <summary>
        /// Passing nulls makes both dependencies resolve from the object builder.
        /// </summary>
        public SyncMatterTask() : this(null,null)
        {
        }

        public SyncMatterTask(IMatterRepository repository, ISyncDataService service) : base("SyncMatterTask")
        {
            _matterRepository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IMatterRepository>();
            _dataService = service ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
        }


        protected override BaseData<XElement> GetNext()
        {
            return (_matterRepository.GetFromChangeQueue());
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            // Each hook uses as with a null check, so a null or non-Matter item is quietly skipped
            // rather than throwing.
            var matter = data as Matter;
            if (matter == null)
                return;

            _matterRepository.RemoveFromChangeQueue(matter);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            var matter = data as Matter;
            if (matter == null)
                return;

            _dataService.SyncMatter(matter);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var matter = data as Matter;
            if (matter == null)
                return;

            Log.Error("sync matter " + matter.MatterGuid + " failed. move to poison");
            // Only the MatterGuid is handed to the poison queue, while OnSuccess removes the item
            // by passing the whole Matter.
            _matterRepository.MoveToPoisonQueue(matter.MatterGuid);
        }
    }
}
