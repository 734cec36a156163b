/*
 * Syncs staff records from the repository's change queue through ISyncDataService. Successful
 * items are removed from the queue by StaffId; failed ones are logged and moved to the poison
 * queue by StaffId.
 */
namespace BrataNia.Client.Sync.Tasks
{
    using System.Xml.Linq;
    using Model;
    using Repositories;
    using Services;

    internal class SyncStaffTask : AbstractSyncTask<XElement>
    {
        private readonly IStaffRepository _repository;
        private readonly ISyncDataService _service;

        /// <summary>
        /// No injection point: both dependencies are always resolved from the ObjectBuilderFactory
        /// container.
        /// </summary>
        public SyncStaffTask() : base("SyncStaff")
        {
            _repository = Helper.ObjectBuilderFactory.Instance().GetBuilder().Get<IStaffRepository>();
            _service = Helper.ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
        }

        protected override BaseData<XElement> GetNext()
        {
            return _repository.GetFromChangeQueue();
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var staff = (Staff) data;
            // The repository works by StaffId rather than by the Staff object.
            _repository.RemoveFromChangeQueue(staff.StaffId);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var staff = (Staff) data;
            Log.Error("sync staff " + staff.StaffId + " failed. move to poison");
            _repository.MoveToPoisonQueue(staff.StaffId);
        }


        protected override void TrySync(BaseData<XElement> data)
        {
            var staff = (Staff) data;
            _service.SyncStaff(staff);
        }
    }
}
