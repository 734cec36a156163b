/*
 * Sends cards from the card change queue through the sync data service, one item per pass. GetNext
 * takes the next queued card and TrySync hands it to SyncCard. OnSuccess removes the card from the
 * change queue, and OnFailure logs its CardGuid and moves it to the poison queue.
 */
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Client.Sync.Helper;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Tasks
{
    public class SyncCardTask : AbstractSyncTask<XElement>
    {
        private readonly ICardRepository _cardRepository;
        private readonly ISyncDataService _dataService;

        /// <summary>
        /// Passing nulls makes both the repository and the data service resolve from the object
        /// builder.
        /// </summary>
        public SyncCardTask() : this(null,null)
        {
        }

        public SyncCardTask(ICardRepository cardRepository, ISyncDataService dataService) : base("SyncCardTask")
        {
            _cardRepository = cardRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ICardRepository>();
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
       }


        protected override BaseData<XElement> GetNext()
        {
            return (_cardRepository.GetFromChangeQueue());
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var card = (Card) data;
            _cardRepository.RemoveFromChangeQueue(card);
        }
        protected override void OnFailure(BaseData<XElement> data)
        {
            var card = (Card) data;
            Log.Error("sync card " + card.CardGuid + " failed. move to poison");
            // The poison move is keyed by CardGuid, while the success path removes by passing the
            // whole card.
            _cardRepository.MoveToPoisonQueue(card.CardGuid);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // The hard cast expects every queued item to be a Card; any other type throws
            // InvalidCastException here.
            var card = (Card) data;
            _dataService.SyncCard(card);
        }
    }
}
