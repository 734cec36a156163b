/*
 * Handler contract for IPC messages: a check method, and a handle method that also receives the
 * notification icon view.
 */
using RenteFen.Client.FrontView.Views;
using RenteFen.Client.IPC.Message;


namespace RenteFen.Client.FrontView.Message
{
    interface IIpcMessageHandler
    {
        bool CanHandle(IpcMessage message);
        void Handle(IpcMessage message, INotificationIconView view);
    }
}
