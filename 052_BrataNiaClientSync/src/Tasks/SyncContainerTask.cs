/*
 * Sends containers from the container change queue through the sync data service. GetNext reads
 * the next queued container and TrySync passes it to SyncContainer. OnSuccess removes it from the
 * change queue, and OnFailure logs its ContainerId and moves it to the poison queue under that id.
 */
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Services;
using BrataNia.Client.Sync.Helper;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Tasks
{
    public class SyncContainerTask : AbstractSyncTask<XElement>
    {
        private readonly IContainerRepository _repository;
        private readonly ISyncDataService _dataService;

        /// <summary>
        /// Passing nulls makes both dependencies resolve from the object builder.
        /// </summary>
        public SyncContainerTask() : this(null,null)
        {
        }

        public SyncContainerTask(IContainerRepository repository, ISyncDataService dataService) : base("SyncContainerTask")
        {
            _repository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IContainerRepository>();
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
       }


        protected override BaseData<XElement> GetNext()
        {
            return (_repository.GetFromChangeQueue());
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var container = (Container) data;
            _repository.RemoveFromChangeQueue(container);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var container = (Container) data;
            Log.Error("sync container " + container.ContainerId + " failed. move to poison");
            // The poison queue is given only the ContainerId, while OnSuccess passes the whole
            // container.
            _repository.MoveToPoisonQueue(container.ContainerId);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // The hard cast expects a Container; any other item type throws InvalidCastException.
            var container = (Container) data;
            _dataService.SyncContainer(container);
        }
    }
}
