/*
 * Initial sync state: it dispatches requests to authentication, reconfig and restart handlers
 * unless others are injected. Every handler that accepts a request runs it. Polling is disabled on
 * construction, so StopPolling leaves the state unchanged.
 */
using System.Collections.Generic;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Tasks;


namespace BrataNia.Client.Sync.State
{
  internal class InitialState : SyncState
  {
    private readonly List<RequestHandler> _handlers;
    private bool _disposed;

    public InitialState() : this(null, null, null)
    {
    }

    /// <summary>
    /// Null handlers select the default list; a null tasks array, as passed by the parameterless
    /// constructor, adds no tasks.
    /// </summary>
    public InitialState(IResponseManager responseManager, IEnumerable<RequestHandler> handlers, params ISyncTask[] tasks)
      : base(responseManager)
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

      DomainEvents.RaiseEvent(new DisablePollingEvent());
    }

    protected override void HandleRequest(Request request)
    {
      if (_disposed)
      {
        // After Dispose, each request is logged and dropped without reaching any handler.
        Log.Warn("Disposed still received request events. all ignored.");
        return;
      }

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
      // True when at least one handler accepts the request; Find stops at the first match.
      return _handlers.Find(h => h.CanHandle(request)) != null;
    }

    public override string ToString()
    {
      return "InitialOnlineState";
    }
    protected override void Dispose(bool disposing)
    {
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
