/*
 * Handles a pause request only by raising the same StartFullUpdateEvent that the list handlers
 * raise before a full rebuild; the resume handler raises the matching FinishedFullUpdateEvent.
 */
using log4net;
using BrataNia.Client.Sync.Events;

namespace BrataNia.Client.Sync.Requests
{
    internal class PauseMessageProcessingRequestHandler : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ILog _log;

        public PauseMessageProcessingRequestHandler() : this(null)
        {
        }

        public PauseMessageProcessingRequestHandler(IResponseManager responseManager)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _log = LogManager.GetLogger("PauseMessageProcessingRequestHandler");
        }

        public override bool CanHandle(Request request)
        {
            return request.Header.Action == RequestAction.PauseMessageProcessing;
        }

        protected override void HandleRequest(Request request)
        {
            _log.Info("Handling PauseMessageProcessing request.");
            // This handler raises no finish event; in the shown code the finish event comes from
            // the resume handler and from the end of each full list rebuild.
            DomainEvents.RaiseEvent(new StartFullUpdateEvent());
        }

        protected override IResponseManager ResponseManager
        {
            get { return _responseManager; }
        }
    }
}
