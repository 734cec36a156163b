/*
 * Routes each incoming IPC message to the tray view. It offers the message to a fixed handler list
 * in order and calls Handle on every handler whose CanHandle accepts it. Each listed handler
 * accepts a different message type, so at most one acts per message; a message of an unlisted type
 * is dropped.
 */
using System.Collections.Generic;
using RenteFen.Client.FrontView.Views;
using RenteFen.Client.IPC.Message;

namespace RenteFen.Client.FrontView.Message
{
    class NotifyViewNotificationDispatcher : INotificationDispatcher
    {
        private readonly INotificationIconView _view;

        /// <summary>
        /// Static, so these handlers and the singleton queue they share are built once and used by
        /// every dispatcher instance.
        /// </summary>
        private static readonly List<IIpcMessageHandler> Handlers = new List<IIpcMessageHandler>()
        {
            new ActionNotificationMessageHandler(),
            new OfflineNotificationHandler(),
            new OnlineNotificationHandler(),
            new ServerUnreachableNotificationHandler(),
            new ServiceStoppedMessageHandler(),
            new ClearMessageNotificationHandler(),
            new DocumentRecordUploadNotificationHandler(),
            new DocumentBinaryUploadNotificationHandler(),
            new PendingDocumentsNotificationHandler(),
            new InstanceChangedNotificationHandler()
        };

        public NotifyViewNotificationDispatcher(INotificationIconView view)
        {
            _view = view;
        }

        public void Dispatch(IpcMessage message)
        {
            foreach (var handler in Handlers)
            {
                if ( handler.CanHandle(message))
                {
                    handler.Handle(message, _view);
                }
            }
        }
    }
}
