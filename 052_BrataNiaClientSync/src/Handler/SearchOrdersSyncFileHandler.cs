/*
 * Imports saved search orders from a sync file. Each Search element is wrapped in a SearchOrder
 * and saved straight away, in file order.
 */
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Model;
using BrataNia.Contracts.DataContracts;
using log4net;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Handler
{
    internal class SearchOrdersSyncFileHandler : SyncFileHandler
    {
        private readonly ISearchRepository _searchRepository;

        public SearchOrdersSyncFileHandler()
            : this(null)
        {
        }

        public SearchOrdersSyncFileHandler(ISearchRepository searchRepository) : base(SyncDataType.SearchOrders)
        {
            // A null repository falls back to the file-backed search repository.
            _searchRepository = searchRepository ?? new FileSearchRepository();
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            using (var xnReader = new XElementReader(file.SyncFileName, "Search"))
            {
                // An element that fails to convert or save ends the import, while the orders saved
                // before it remain.
                while (xnReader.Read())
                {
                    // Unlike most handlers, this save takes no NotifyNordeDor flag.
                    _searchRepository.SaveSearchOrder(new SearchOrder(xnReader.Current));
                }
            }
            LogManager.GetLogger("SearchOrdersSyncFileHandler").Debug(@"search orders OK");
        }
    }
}
