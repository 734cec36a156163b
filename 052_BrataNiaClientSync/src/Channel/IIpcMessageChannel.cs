/*
 * Contract for sending an IpcMessage; IpcMessageChannel implements it through an IPC communicator.
 */
using RenteFen.Client.IPC.Message;

namespace BrataNia.Client.Sync.Channel
{
    public interface IIpcMessageChannel
    {
        void Send(IpcMessage message);
    }
}
