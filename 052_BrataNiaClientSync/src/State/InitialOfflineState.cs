/*
 * State for a client that starts without a network connection: every incoming request, local or
 * remote, is answered with Offline and then deleted, and polling is disabled on construction.
 */
using System;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Responses;
using BrataNia.Client.Sync.Tasks;


namespace BrataNia.Client.Sync.State
{
  internal class InitialOfflineState : SyncState
  {
    public InitialOfflineState() : this(null)
    {
    }

    public InitialOfflineState(IResponseManager responseManager) : base(responseManager)
    {
      DomainEvents.RaiseEvent(new DisablePollingEvent());
    }

    /// <summary>
    /// Acts only on RestartSyncServiceRequest, using a new handler each time; any other request is
    /// ignored.
    /// </summary>
    protected override void HandleRequest(Request request)
    {
      if (request is RestartSyncServiceRequest)
      {
        var handler = new RestartSyncServiceRequestHandler();
        handler.Handle(request);
      }
    }

    protected override bool CanHandleRequest(Request request)
    {
      // Always false, so no request counts as handleable in this state.
      return false;
    }

    protected override void OnReceiveLocalRequest(LocalRequestReceivedEvent e)
    {
      // Local and remote requests take the same path: an Offline reply carrying the request's
      // action and id, then a delete event.
      SendOfflineResponseAndDeleteRequest(e.ReceivedRequest);
    }
    protected override void OnRequestReceived(RequestReceivedEvent e)
    {
      SendOfflineResponseAndDeleteRequest(e.ReceivedRequest);
    }

    private void SendOfflineResponseAndDeleteRequest(Request request)
    {
      ResponseManager.Send(new Response
      {
        Action = request.Header.Action,
        Request = request,
        RequestId = request.Header.RequestId,
        ResponseDate = DateTime.Now,
        Result = RequestActionResult.Offline
      });

      DomainEvents.RaiseEvent(new DeleteRequestEvent(request.Header.RequestId));
    }

    public override string ToString()
    {
      return "InitialOffline";
    }

    public override SyncState StopPolling()
    {
      // disable False alarm by StopPolling  has already disabled in constructor.
      return this;
    }
  }
}
