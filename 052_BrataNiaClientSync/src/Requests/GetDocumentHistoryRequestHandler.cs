/*
 * Fetches the history of each requested document from the sync data service, using the current
 * context's token and the request id. It saves each result's Data as a QueryResultData keyed by
 * that same request id, so every document in one request is stored under one id. Null constructor
 * arguments fall back to the file-based response manager and repository and to the default data
 * service.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetDocumentHistoryRequestHandler
        : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ISyncDataService _dataService;
        private readonly IQueryResultRespository _resultRepository;

        public GetDocumentHistoryRequestHandler()
            : this(null, null, null)
        {
        }

        public GetDocumentHistoryRequestHandler(IResponseManager responseManager,
            ISyncDataService dataService, IQueryResultRespository resultRepository)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _dataService = dataService ?? new SyncDataService();
            _resultRepository = resultRepository ?? new FileQueryResultRepository();
        }
        public override bool CanHandle(Request request)
        {
            return request.GetType() == typeof(GetDocumentHistoryRequest);
        }

        protected override IResponseManager ResponseManager
        {
            get { return this._responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            var thereq = (GetDocumentHistoryRequest)request;

            // The token is read once and reused for every document in the loop.
            AccessToken token = ContextManager.CurrentContext.Token;
            // Each history is saved before the next one is fetched. A failure partway leaves the
            // earlier results saved, and an empty id list does nothing.
            foreach (var documentId in thereq.DocumentIdList)
            {
                DocumentHistoryList documentHistoryList = _dataService.GetDocumentHistory(token, documentId, thereq.Header.RequestId);
                _resultRepository.Save(new QueryResultData(thereq.Header.RequestId, documentHistoryList.Data));
            }
        }
    }
}
