/*
 * Handles GetSearchRequest by fetching each requested search order from the sync data service,
 * using the current context's token and the request id. Each order is saved to the search
 * repository before the next one is fetched. When a constructor argument is null, a default
 * implementation is used, so the parameterless constructor builds every dependency itself.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetSearchRequestHandler : BrataNia.Client.Sync.Requests.RequestHandler
    {
        public GetSearchRequestHandler() : this(null, null, null)
        {
        }

        public GetSearchRequestHandler(IResponseManager responseManager, ISearchRepository searchRepository, ISyncDataService dataService)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _searchRepository = searchRepository ?? RepositoryFactory.GetFactory().Create<ISearchRepository>();
            _dataService = dataService ?? new SyncDataService();
        }

        public override bool CanHandle(Request request)
        {
            // The exact type is compared, so subclasses of GetSearchRequest are not accepted.
            return request.GetType() == typeof(GetSearchRequest);
        }

        protected override IResponseManager ResponseManager { get { return _responseManager; } }

        protected override void HandleRequest(Request request)
        {
            var getSearchRequest = (GetSearchRequest)request;
            var token = ContextManager.CurrentContext.Token;
            // Fetch and save run in sequence for each GUID. An exception from either stops the
            // loop, and searches saved before it stay saved.
            foreach (var guid in getSearchRequest.RequestedSearchGuidList)
            {
                var search = _dataService.GetSearchOrder(token, guid, getSearchRequest.Header.RequestId);
                _searchRepository.SaveSearchOrder(search);
            }
        }

        private readonly ISearchRepository _searchRepository;
        private readonly IResponseManager _responseManager;
        private readonly ISyncDataService _dataService;
    }
}
