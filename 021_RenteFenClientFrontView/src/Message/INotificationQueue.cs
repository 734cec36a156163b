/*
 * Collection contract for action messages: add, remove, clear, and an emptiness check.
 */
using RenteFen.Client.IPC.Message;

namespace RenteFen.Client.FrontView.Message
{
    interface INotificationQueue
    {
        void Add(ActionMessage message);
        void Remove(ActionMessage message);
        void Clear();
        bool IsEmpty();
    }
}
