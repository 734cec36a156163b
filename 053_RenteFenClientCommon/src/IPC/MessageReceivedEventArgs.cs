using System;

namespace RenteFen.Client.IPC
{
    /// <summary>
    /// The bytes of one message as the writer wrote them.
    /// </summary>
    public class MessageReceivedEventArgs : EventArgs
    {
        public MessageReceivedEventArgs(byte[] data)
        {
            Data = data;
        }

        public byte[] Data { get; }
    }
}
