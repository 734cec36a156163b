/*
 * Sends documents from the document change queue through the sync data service. GetNext reads the
 * next queued document and TrySync hands it to SyncDocument. OnSuccess removes it from the change
 * queue, and OnFailure logs its DocumentGuid and moves it to the poison queue.
 */
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Services;
using BrataNia.Client.Sync.Helper;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Tasks
{
    internal class SyncDocumentTask : AbstractSyncTask<XElement>
    {
        private readonly IDocumentRepository _repository;
        private readonly ISyncDataService _dataService;

        /// <summary>
        /// Passing nulls makes both dependencies resolve from the object builder.
        /// </summary>
        public SyncDocumentTask() : this(null,null)
        {
        }

        public SyncDocumentTask(IDocumentRepository repository, ISyncDataService dataService) : base("SyncDocumentTask")
        {
            _repository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IDocumentRepository>();
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
        }


        protected override BaseData<XElement> GetNext()
        {
            return (_repository.GetFromChangeQueue());
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var document = (Document) data;
            _repository.RemoveFromChangeQueue(document);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var document = (Document) data;
            Log.Error("sync document " + document.DocumentGuid + " failed. move to poison");
            // Unlike several sibling tasks, the poison move here takes the whole Document rather
            // than only its Guid.
            _repository.MoveToPoisonQueue(document);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // The hard cast expects a Document; any other item type throws InvalidCastException.
            var document = (Document) data;
            _dataService.SyncDocument(document);
        }
    }
}
