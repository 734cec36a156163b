/*
 * Handles DeleteSearchRequest objects by passing all their search ids, together with the request
 * id, to the sync command service in one call. Null constructor arguments fall back to the file
 * response manager and the default command service.
 */
using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync.Requests
{
    internal class DeleteSearchRequestHandler
        : RequestHandler
    {
        public DeleteSearchRequestHandler()
            : this(null, null)
        {
        }

        public DeleteSearchRequestHandler(IResponseManager responseManager,
            ISyncCommandService commandService)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _commandService = commandService ?? new SyncCommandService();
        }

        public override bool CanHandle(Request request)
        {
            // Exact type comparison, so a subclass of DeleteSearchRequest is not matched.
            return request.GetType() == typeof(DeleteSearchRequest);
        }

        protected override IResponseManager ResponseManager
        {
            get { return _responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            var deleteRequest = (DeleteSearchRequest)request;
            _commandService.DeleteSearch(deleteRequest.SearchIdList, request.Header.RequestId);
        }

        private readonly IResponseManager _responseManager;
        private readonly ISyncCommandService _commandService;
    }
}
