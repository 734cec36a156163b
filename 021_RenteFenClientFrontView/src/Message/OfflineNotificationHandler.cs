/*
 * Handlers for connection and service-state messages. Offline and service-stopped messages empty
 * the shared in-progress queue and show a notice. Online and server-unreachable messages switch
 * the icon, record the matching IconType on the view, then show their notice.
 */
using NLog;
using RenteFen.Client.FrontView.Util;
using RenteFen.Client.FrontView.Views;
using RenteFen.Client.IPC.Message;

namespace RenteFen.Client.FrontView.Message
{
    class OfflineNotificationHandler : IpcMessageHandler
    {
        private readonly INotificationQueue _queue;

        /// <summary>
        /// The parameterless constructor lets the dispatcher's static list create the handler.
        /// Passing a queue replaces the shared singleton for this handler only.
        /// </summary>
        public OfflineNotificationHandler() : this( null )
        {
        }

        public OfflineNotificationHandler(INotificationQueue queue)
        {
            _queue = queue ?? NotificationQueue.Create();
        }

        public override bool CanHandle(IpcMessage message)
        {
            return message.MessageType == IpcMessageType.OfflineStatus;
        }

        protected override void HandleMessage(IpcMessage message, INotificationIconView view)
        {
            // Once the queue is cleared, a later action completion finds it empty and stops the
            // sync animation.
            _queue.Clear();
            view.ChangeIcon(IconManagerFactory.IconManager.OfflineIcon);
            view.ShowOfflineMessage();
        }
    }

    class OnlineNotificationHandler : IpcMessageHandler
    {
        public override bool CanHandle(IpcMessage message)
        {
            return message.MessageType == IpcMessageType.OnlineStatus;
        }

        protected override void HandleMessage(IpcMessage message, INotificationIconView view)
        {
            view.ChangeIcon(IconManagerFactory.IconManager.IdleIcon);
            view.CurrentIconType = IconType.Idle;
            view.ShowOnlineMessage();
        }
    }

    class ServerUnreachableNotificationHandler : IpcMessageHandler
    {
        public override bool CanHandle(IpcMessage message)
        {
            return message.MessageType == IpcMessageType.ServerUnreachable;
        }

        protected override void HandleMessage(IpcMessage message, INotificationIconView view)
        {
            view.ChangeIcon(IconManagerFactory.IconManager.WarningIcon);
            view.CurrentIconType = IconType.Warning;
            view.ShowServerUnreachableMessage();
        }
    }

    /// <summary>
    /// Implements IIpcMessageHandler directly instead of deriving from IpcMessageHandler.
    /// Exceptions from Clear or from the view are therefore not caught here and propagate into the
    /// dispatcher's loop.
    /// </summary>
    class ServiceStoppedMessageHandler : IIpcMessageHandler
    {
        private readonly INotificationQueue _queue;

        public ServiceStoppedMessageHandler() : this( null )
        {
        }

        public ServiceStoppedMessageHandler(INotificationQueue queue)
        {
            // By default this shares the singleton queue that the action handler fills.
            _queue = queue ?? NotificationQueue.Create();
        }

        public bool CanHandle(IpcMessage message)
        {
            return message.MessageType == IpcMessageType.ServiceStopped;
        }

        public void Handle(IpcMessage message, INotificationIconView view)
        {
            _queue.Clear();
            view.ShowServiceStoppedMessage();
        }
    }
}
