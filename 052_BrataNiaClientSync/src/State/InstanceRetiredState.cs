/*
 * State for a retired instance: its request events dispatch only Authenticate and Reconfig
 * requests, and every other request, local or remote, gets an InstanceRetired reply and is
 * deleted. Disposal unsubscribes it from both request events and does nothing on a second call.
 */
using System;
using System.Collections.Generic;
using log4net;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Responses;


namespace BrataNia.Client.Sync.State
{
  internal class InstanceRetiredState : SyncState
  {
    private readonly List<RequestHandler> _handlers;
    private bool _disposed;

    public InstanceRetiredState() : this(null)
    {
    }

    public InstanceRetiredState(IResponseManager responseManager)
      : base(responseManager)
    {
      // Fixed list built with parameterless handler constructors; unlike the other states, no
      // handlers or tasks can be injected and polling is not disabled here.
      _handlers = new List<RequestHandler>
      {
        new AuthenticationRequestHandler(),
        new ReconfigRequestHandler(),
        new RestartSyncServiceRequestHandler()
      };
    }

    protected override void HandleRequest(Request request)
    {
      if (_disposed)
      {
        LogManager.GetLogger("InstanceRetiredState").Warn("Disposed but still received requests.");
        return;
      }

      // Stops after the first handler that accepts the request, so at most one handler runs.
      foreach (var handler in _handlers)
      {
        if (!handler.CanHandle(request))
        {
          continue;
        }

        handler.Handle(request);

        return;
      }
    }

    protected override bool CanHandleRequest(Request request)
    {
      // Decided by the header action alone, without asking the handlers.
      return request.Header.Action == RequestAction.Authenticate ||
             request.Header.Action == RequestAction.Reconfig;
    }
    protected override void OnRequestReceived(RequestReceivedEvent e)
    {
      // Once disposed, a remote request gets no reply and is only logged.
      if (_disposed)
      {
        Log.Warn("disposed but still received requests");
        return;
      }
      var request = e.ReceivedRequest;
      if (!CanHandleRequest(request))
      {
        ResponseManager.Send(new Response
        {
          Action = request.Header.Action,
          Request = request,
          RequestId = request.Header.RequestId,
          ResponseDate = DateTime.Now,
          Result = RequestActionResult.InstanceRetired
        });

        DomainEvents.RaiseEvent(new DeleteRequestEvent(request.Header.RequestId));
        return;
      }

      HandleRequest(request);
    }
    
    protected override void OnReceiveLocalRequest(LocalRequestReceivedEvent e)
    {
      var request = e.ReceivedRequest;
      if (!CanHandleRequest(request))
      {
        ResponseManager.Send(new Response
        {
          Action = request.Header.Action,
          Request = request,
          RequestId = request.Header.RequestId,
          ResponseDate = DateTime.Now,
          Result = RequestActionResult.InstanceRetired
        });

        DomainEvents.RaiseEvent(new DeleteRequestEvent(request.Header.RequestId));

        return;
      }

      HandleRequest(request);
    }
    protected override void Dispose(bool disposing)
    {
      // A repeat call returns at once, so unsubscribing and base disposal happen only once.
      if (_disposed)
      {
        return;
      }
      // Unsubscribing keeps both request events from reaching this state after disposal.
      DomainEvents.Unsubscribe<RequestReceivedEvent>(OnRequestReceived);
      DomainEvents.Unsubscribe<LocalRequestReceivedEvent>(OnReceiveLocalRequest);
      _disposed = true;
      base.Dispose(disposing);
    }

    public override string ToString()
    {
      return "InstanceRetiredState";
    }

    public override SyncState StopPolling()
    {
      // Returns this without raising any event, so polling keeps whatever setting it already had.
      return this;
    }
  }
}
