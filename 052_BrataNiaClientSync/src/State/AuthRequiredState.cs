/*
 * State used while the client must authenticate again: requests that one of its handlers accepts
 * are dispatched, and any other request gets a ReauthRequired reply followed by a
 * DeleteRequestEvent for its id. Polling is disabled as soon as the state is built, which is why
 * StopPolling just returns this.
 */
using System;
using System.Collections.Generic;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Responses;
using BrataNia.Client.Sync.Tasks;


namespace BrataNia.Client.Sync.State
{
  internal class AuthRequiredState : SyncState
  {
    private readonly List<RequestHandler> _handlers;
    private bool _disposed;

    public AuthRequiredState() : this(null, null, null)
    {
    }

    /// <summary>
    /// With handlers null the defaults are authentication, reconfig and restart handlers; the
    /// parameterless constructor also passes null as the params array, hence the tasks check below.
    /// </summary>
    public AuthRequiredState(IResponseManager responseManager, IEnumerable<RequestHandler> handlers, params ISyncTask[] tasks) : base(responseManager)
    {
      if (handlers != null)
      {
        _handlers = new List<RequestHandler>(handlers);
      }
      else
      {
        _handlers = new List<RequestHandler>
        {
          new AuthenticationRequestHandler(null, null, ResponseManager, null),
          new ReconfigRequestHandler(),
          new RestartSyncServiceRequestHandler()
        };
      }

      if (tasks != null)
      {
        this.tasks.AddRange(tasks);
      }

      // Raised in the constructor, so polling is off before any request reaches this state.
      DomainEvents.RaiseEvent(new DisablePollingEvent());
    }

    protected override void HandleRequest(Request request)
    {
      if (_disposed)
      {
        Log.Warn("Disposed still received request events. all ignored.");
        return;
      }

      // Every handler whose CanHandle is true runs, not just the first, so a request matched by
      // two handlers is handled twice.
      _handlers.ForEach(h =>
      {
        if (h.CanHandle(request))
        {
          h.Handle(request);
        }
      });
    }

    protected override bool CanHandleRequest(Request request)
    {
      return _handlers.Find(h => h.CanHandle(request)) != null;
    }

    protected override void OnRequestReceived(RequestReceivedEvent e)
    {
      var request = e.ReceivedRequest;
      if (!CanHandleRequest(request))
      {
        SendReauthRequiredResponseAndDeleteRequest(e.ReceivedRequest);
        return;
      }

      HandleRequest(request);
    }

    protected override void OnReceiveLocalRequest(LocalRequestReceivedEvent e)
    {
      var request = e.ReceivedRequest;
      if (!CanHandleRequest(request))
      {
        SendReauthRequiredResponseAndDeleteRequest(e.ReceivedRequest);
        return;
      }

      HandleRequest(request);
    }

    private void SendReauthRequiredResponseAndDeleteRequest(Request request)
    {
      ResponseManager.Send(new Response
      {
        Action = request.Header.Action,
        Request = request,
        RequestId = request.Header.RequestId,
        ResponseDate = DateTime.Now,
        Result = RequestActionResult.ReauthRequired
      });

      DomainEvents.RaiseEvent(new DeleteRequestEvent(request.Header.RequestId));
    }

    public override string ToString()
    {
      return "AuthRequiredState";
    }
    protected override void Dispose(bool disposing)
    {
      // Set before base disposal so that HandleRequest ignores any request event that still
      // arrives.
      _disposed = true;
      base.Dispose(disposing);
    }

    public override SyncState StopPolling()
    {
      // disable False alarm by StopPolling  has already disabled in constructor.
      return this;
    }
  }
}
