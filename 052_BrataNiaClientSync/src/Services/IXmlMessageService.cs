using BrataNia.Contracts.DataContracts;
using System;

namespace BrataNia.Client.Sync.Services
{
    // Specialized interface to the XML message service
    public interface IXmlMessageService : IDisposable
    {
        // Fetch all outstanding firm message from the given sequence number onwards
        Message[] GetMessages(AccessToken token, long lastSequenceNumber);

        // Mark message as handled
        void Ack(AccessToken token, long[] messageIds);
    }
}
