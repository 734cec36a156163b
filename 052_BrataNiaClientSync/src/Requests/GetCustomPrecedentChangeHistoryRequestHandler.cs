/*
 * Handler matched to GetCustomPrecedentChangeHistoryRequest by exact type. Its HandleRequest
 * rejects a null request, casts the request, and then always throws NotSupportedException, so a
 * matched request never completes successfully here.
 */
using System;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetCustomPrecedentChangeHistoryRequestHandler
        : RequestHandler
    {
        private readonly IResponseManager _responseManager;

        /// <summary>
        /// Has the same effect as passing null to the other constructor: responses go through a new
        /// FileResponseManager.
        /// </summary>
        public GetCustomPrecedentChangeHistoryRequestHandler()
        {
            _responseManager = new FileResponseManager();
        }

        public GetCustomPrecedentChangeHistoryRequestHandler(IResponseManager responseManager)
        {
            _responseManager = responseManager ?? new FileResponseManager();
        }

        public override bool CanHandle(Request request)
        {
            return request.GetType() == typeof(GetCustomPrecedentChangeHistoryRequest);
        }

        protected override IResponseManager ResponseManager
        {
            get { return this._responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            if (request == null)
                throw new ArgumentNullException("request");

            var thereq = (GetCustomPrecedentChangeHistoryRequest)request;

            throw new NotSupportedException("getting custom precedent change history is not supported.");
        }
    }
}
