/*
 * Fetches each requested document from the sync data service by Guid, using the current context's
 * token and the request id, and saves it to the document repository. When no repository is
 * supplied, one is created through RepositoryFactory. The response manager and data service also
 * have defaults when null.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetDocumentRequestHandler
        : RequestHandler
    {
        private readonly IDocumentRepository _documentRepository;
        private readonly IResponseManager _responseManager;
        private readonly ISyncDataService _dataService;

        public GetDocumentRequestHandler()
            : this(null, null, null)
        {
        }

        public GetDocumentRequestHandler(IResponseManager responseManager, IDocumentRepository documentRepository, ISyncDataService dataService)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _documentRepository = documentRepository ?? RepositoryFactory.GetFactory().Create<IDocumentRepository>();
            _dataService = dataService ?? new SyncDataService();
        }

        public override bool CanHandle(Request request)
        {
            return request.GetType() == typeof(GetDocumentRequest);
        }

        protected override IResponseManager ResponseManager
        {
            get { return this._responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            var getDocRequest = (GetDocumentRequest)request;

            var token = ContextManager.CurrentContext.Token;
            // One service call and one save per id, in list order. An exception stops the loop
            // with earlier documents already saved, and an empty list makes no calls.
            foreach (var documentId in getDocRequest.RequestedDocumentGuidList)
            {
                var document = _dataService.GetDocument(token, documentId, getDocRequest.Header.RequestId);
                _documentRepository.Save(document);
            }
        }
    }
}
