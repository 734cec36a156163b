/*
 * Contract for queueing messages and for starting or stopping their delivery; NordeDorCommunicator
 * sends the queued messages on a timer.
 */
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using RenteFen.Client.Common;

namespace BrataNia.Client.Sync.Channel
{
    public interface INordeDorCommunicator
    {
        void Enqueue(BaseMessage message);

        void Start();

        void Stop();
    }
}
