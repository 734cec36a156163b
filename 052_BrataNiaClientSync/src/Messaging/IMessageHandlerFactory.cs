/*
 * Builds the message handlers as a sequence, which callers can scan using CanHandle.
 */
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Messaging
{
    public interface IMessageHandlerFactory
    {
        IEnumerable<IMessageHandler> CreateMessageHandlers();
    }
}
