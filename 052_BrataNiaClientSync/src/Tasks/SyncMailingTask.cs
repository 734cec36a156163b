/*
 * Sends mailings from the mailing change queue through the sync data service. GetNext reads the
 * next queued mailing and TrySync passes it to SyncMailing. OnSuccess removes it from the change
 * queue, and OnFailure logs its MailingId and moves the whole mailing to the poison queue.
 */
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Services;
using BrataNia.Client.Sync.Helper;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Tasks
{
    internal class SyncMailingTask : AbstractSyncTask<XElement>
    {
        private readonly IMailingRepository _repository;
        private readonly ISyncDataService _dataService;

        public SyncMailingTask(IMailingRepository repository, ISyncDataService dataService) : base("SyncRecurringMatterTask")
        {
            _repository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IMailingRepository>();
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
        }
        /// <summary>
        /// Passing nulls makes both the repository and the data service resolve from the object
        /// builder.
        /// </summary>
        public SyncMailingTask() : this(null,null)
        {
        }


        protected override BaseData<XElement> GetNext()
        {
            return (_repository.GetFromChangeQueue());
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var mailing = (Mailing) data;
            _repository.RemoveFromChangeQueue(mailing);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var mailing = (Mailing) data;
            Log.Error("sync mailing " + mailing.MailingId + " failed. move to poison");
            _repository.MoveToPoisonQueue(mailing);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // The hard cast expects a Mailing; any other item type throws InvalidCastException.
            var mailing = (Mailing) data;
            _dataService.SyncMailing(mailing);
        }
    }
}
