/*
 * Handlers that turn incoming IPC messages into tray-view changes. Action messages feed a queue of
 * in-progress actions, and that queue decides when the sync animation runs. A clear-queue message
 * empties the queue through a ClearMessagesEvent and resets the icon. Pending-count messages
 * update the view's summary, and instance-changed messages clear the view. Each handler is chosen
 * because its CanHandle matches exactly one message type.
 */
using NLog;
using RenteFen.Client.FrontView.Views;
using RenteFen.Client.FrontView.Util;
using RenteFen.Client.FrontView.Events;
using RenteFen.Client.IPC.Message;
using System.Windows.Forms;

namespace RenteFen.Client.FrontView.Message
{
    class ActionNotificationMessageHandler : IpcMessageHandler
    {
        private readonly INotificationQueue _notificationQueue;
        private readonly Logger _log;

        public ActionNotificationMessageHandler() : this( null )
        {
        }

        public ActionNotificationMessageHandler(INotificationQueue queue)
        {
            // Without a queue argument the shared singleton is used, so when the offline or
            // service-stopped handlers clear it, this handler's animation decision changes too.
            _notificationQueue = queue ?? NotificationQueue.Create();
            _log = LogManager.GetLogger("ActionNotificationMessageHandler");
        }

        public override bool CanHandle(IpcMessage message)
        {
            return message.MessageType == IpcMessageType.ActionMessage; 
        }

        protected override void HandleMessage(IpcMessage message, INotificationIconView view)
        {
            var msg = message.GetMessageBodyAs<ActionMessage>();
            _log.Info("processing message {0} {1} ", msg.MessageId, msg.Status);
            // InProgress adds the message and starts the animation; the queue ignores a repeat
            // MessageId. Any other status counts as finished.
            if (msg.Status == ActionStatus.InProgress)
            {
                _notificationQueue.Add(msg);
                view.StartSyncAnimation();
            }
            else
            {
                _notificationQueue.Remove(msg);
                // The animation stops only when no action remains. With A and B in progress,
                // finishing A keeps it running; finishing B stops it.
                if (_notificationQueue.IsEmpty())
                {
                    view.StopSyncAnimation();
                }
            }
        }
    }

    class ClearMessageNotificationHandler : IpcMessageHandler
    {
        public override bool CanHandle(IpcMessage message)
        {
            return message.MessageType == IpcMessageType.ClearMessageQueue;
        }

        protected override void HandleMessage(IpcMessage message, INotificationIconView view)
        {
            // Raised before the animation stops. The queue is registered for ClearMessagesEvent,
            // so it is already empty when the icon returns to idle.
            DomainEvents.RaiseEvent(new ClearMessagesEvent());
            view.StopSyncAnimation();
            view.ChangeIcon(Util.IconManagerFactory.IconManager.IdleIcon);
        }
    }

    class PendingDocumentsNotificationHandler : IpcMessageHandler
    {
        public override bool CanHandle(IpcMessage message)
        {
            return message.MessageType == IpcMessageType.PendingDocumentCount;
        }

        protected override void HandleMessage(IpcMessage message, INotificationIconView view)
        {
            var msg = message.GetMessageBodyAs<PendingDocumentsMessage>();
            view.UpdateSummary( msg.PendingCount );
        }
    }

    class InstanceChangedNotificationHandler : IpcMessageHandler
    {
        public override bool CanHandle(IpcMessage message)
        {
            return message.MessageType == IpcMessageType.InstanceChanged;
        }

        protected override void HandleMessage(IpcMessage message, INotificationIconView view)
        {
            view.Clear();
        }
    }
}
