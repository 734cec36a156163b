/*
 * Sends people from the person change queue through the sync data service. GetNext takes the next
 * queued person and TrySync passes it to SyncPerson. OnSuccess removes the person from the change
 * queue, and OnFailure logs the PersonGuid and moves the person to the poison queue by that Guid.
 */
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Tasks
{
    internal class SyncPersonTask : AbstractSyncTask<XElement>
    {
        private readonly IPersonRepository _repository;
        private readonly ISyncDataService _service;

        /// <summary>
        /// This is the only constructor, so both the repository and the service always come from
        /// the object builder and cannot be passed in.
        /// </summary>
        public SyncPersonTask() : base("SyncPersonTask")
        {
            _repository = ObjectBuilderFactory.Instance().GetBuilder().Get<IPersonRepository>();
            _service = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
        }


        protected override BaseData<XElement> GetNext()
        {
            return (_repository.GetFromChangeQueue());
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var person = (Person) data;
            _repository.RemoveFromChangeQueue(person);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var person = (Person) data;
            Log.Error("sync person " + person.PersonGuid + " failed. move to poison");
            _repository.MoveToPoisonQueue(person.PersonGuid);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // The hard cast expects a Person; any other item type throws InvalidCastException.
            var person = (Person) data;
            _service.SyncPerson(person);
        }
    }
}
