/*
 * A sync state for an expired license: it accepts every incoming request, passes authentication
 * requests to the first handler in its list, and answers any other request with a LicenseExpired
 * response plus a DeleteRequestEvent for that request's id. Creating it raises a
 * DisablePollingEvent, so StopPolling has nothing left to do.
 */
using System.Collections.Generic;
using System.Linq;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Responses;

namespace BrataNia.Client.Sync.State
{
    internal class LicenseExpiredState : SyncState
    {
        private readonly List<RequestHandler> _handlers;
        private bool _disposed;

        public LicenseExpiredState() : this(null, null)
        {
        }

        /// <summary>
        /// A null handler array gives the default list, with the authentication handler first. A
        /// caller's array must be non-empty and must put the authentication handler first, because
        /// HandleRequest uses First(), which throws on an empty list.
        /// </summary>
        public LicenseExpiredState(IResponseManager responseManager, params RequestHandler[] handlers) :
            base(responseManager)
        {
            if (handlers != null)
                _handlers = new List<RequestHandler>(handlers);
            else
            {
                _handlers = new List<RequestHandler>();
                _handlers.Add(new AuthenticationRequestHandler());
                _handlers.Add(new RestartSyncServiceRequestHandler());
            }
            DomainEvents.RaiseEvent(new DisablePollingEvent());
        }

        /// <summary>
        /// Returning true means the base class never sends Rejected in this state; HandleRequest
        /// answers instead.
        /// </summary>
        protected override bool CanHandleRequest(Request request)
        {
            return true;
        }

        public override string ToString()
        {
            return "LicenseExpiredState";
        }

        protected override void HandleRequest(Request request)
        {
            // After Dispose a late event is only logged, and no response is sent.
            if (_disposed)
            {
                Log.Warn("Disposed but still received requests");
                return;
            }
            // Authentication is the only request this state still processes, so a client can sign
            // in again.
            if (request is AuthenticationRequest)
            {
                _handlers.First().Handle(request);
                return;
            }
            // Every other request gets a LicenseExpired result and is dropped through the delete
            // event, the same way the base class drops rejected requests.
            var response = new Response
            {
                Action = request.Header.Action,
                RequestId = request.Header.RequestId,
                ResponseDate = System.DateTime.Now,
                Result = RequestActionResult.LicenseExpired
            };
            ResponseManager.Send(response);
            DomainEvents.RaiseEvent(new DeleteRequestEvent(request.Header.RequestId));
        }

        /// <summary>
        /// The flag is set before the base unsubscribes, so an event that arrives meanwhile is
        /// ignored.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            _disposed = true;
            base.Dispose(disposing);
        }

        public override SyncState StopPolling()
        {
            return this;
        }
    }
}
