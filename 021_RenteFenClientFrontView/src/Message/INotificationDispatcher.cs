/*
 * Single-method contract that takes an IPC message to dispatch and returns nothing.
 */
using RenteFen.Client.IPC.Message;

namespace RenteFen.Client.FrontView.Message
{
    interface INotificationDispatcher
    {
        void Dispatch(IpcMessage message);
    }
}
