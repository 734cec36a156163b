/*
 * Handles a resume request by raising FinishedFullUpdateEvent, the event that pairs with the pause
 * handler's StartFullUpdateEvent and that each full list rebuild raises when it ends.
 */
using log4net;
using BrataNia.Client.Sync.Events;

namespace BrataNia.Client.Sync.Requests
{
    internal class ResumeMessageProcessingRequestHandler : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ILog _log;

        public ResumeMessageProcessingRequestHandler() : this(null)
        {
        }

        public ResumeMessageProcessingRequestHandler(IResponseManager responseManager)
        {
            _responseManager = responseManager ?? new FileResponseManager();
            _log = LogManager.GetLogger("ResumeMessageProcessingRequestHandler");
        }

        public override bool CanHandle(Request request)
        {
            return request.Header.Action == RequestAction.ResumeMessageProcessing;
        }

        protected override void HandleRequest(Request request)
        {
            _log.Info("Handling ResumeMessageProcessing request.");
            // Raised without checking any prior state, so it is sent even when no pause is in
            // effect.
            DomainEvents.RaiseEvent(new FinishedFullUpdateEvent());
        }

        protected override IResponseManager ResponseManager
        {
            get { return _responseManager; }
        }
    }
}
