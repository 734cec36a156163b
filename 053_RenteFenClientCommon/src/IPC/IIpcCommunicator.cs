using System;
using RenteFen.Client.IPC.Events;

namespace RenteFen.Client.IPC
{
    /// <summary>
    /// One end of the shared-memory channel: the writer writes messages, the reader raises
    /// OnMessageReceived for each message written after StartReader.
    /// </summary>
    public interface IIpcCommunicator : IDisposable
    {
        event MessageReceivedEventHandler OnMessageReceived;

        void StartReader();

        void Write(byte[] data);
    }
}
