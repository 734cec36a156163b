using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync.Requests
{
    internal class SaveSearchTermsAcceptanceRequestHandler : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ISyncCommandService _commandService;

        public SaveSearchTermsAcceptanceRequestHandler() : this(null, null)
        {
        }

        public SaveSearchTermsAcceptanceRequestHandler(IResponseManager responseManager, ISyncCommandService commandService)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _commandService = commandService ?? new SyncCommandService();
        }

        /// <summary>
        /// Determines whether this handler can handle the specified request.
        /// </summary>
        /// <param name="request">The request.</param>
        /// <returns>
        /// 	<c>true</c> if the handler this instance can handle the specified request; otherwise, <c>false</c>.
        /// </returns>
        public override bool CanHandle(Request request)
        {
            return request.GetType() == typeof (SaveSearchTermsAcceptanceRequest);
        }

        /// <summary>
        /// Gets the response manager.
        /// </summary>
        /// <value>The response manager.</value>
        protected override IResponseManager ResponseManager
        {
            get { return _responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            var subscribeCardRequest = (SaveSearchTermsAcceptanceRequest) request;
            
            _commandService.SaveSearchTermsAcceptance(subscribeCardRequest.InstanceAcceptedSearchTerms, request.Header.RequestId);
        }
    }
}
