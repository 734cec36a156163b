/*
 * Delivers payloads to every SignalR connection registered under the payload's session id. If the
 * session has no connections yet, the payload is stored in the message cache. Cached messages are
 * flushed when a session's connection registers, and also before each live send, so older messages
 * go out first. The service relies on ConnectionManager and MessageCacheManager being shared
 * singletons.
 */
using AutomationCore.Domain;
using AutomationCore.Infrastructure.Interfaces;
using AutomationCore.Infrastructure.Services.SignalR;
using Microsoft.AspNetCore.SignalR;
using Microsoft.Extensions.Logging;
using System.Text.Json;
namespace AutomationCore.Infrastructure.Services.SignalR;
public class SignalRService : ISignalRService
{
    private IConnectionManager _connectionManager;
    private IMessageCacheManager _messageManager;
    private ILogger<SignalRService> _logger;

    public SignalRService(IConnectionManager connectionManager, IMessageCacheManager messageManager, ILogger<SignalRService> logger)
    {
        _connectionManager = connectionManager;
        _messageManager = messageManager;
        _logger = logger;
    }

    public async Task SendMessage(IHubClients<IMessageHubClient> hubClients, AutomationCorePayload payload, bool sendToLDPipe = false)
    {
        var connectionIds = _connectionManager.GetConnections(payload.SessionId);
        // With no live connection the payload is parked and delivered once a connection for that
        // session registers.
        if (connectionIds == null || connectionIds.Count == 0)
        {
            _logger.LogDebug("Session " + payload.SessionId + " : not found yet, caching message " + JsonSerializer.Serialize(payload));
            _messageManager.AddMessage(payload.SessionId, payload);
        }
        else
        {
            foreach (var item in connectionIds)
            {
                // The cache is flushed before the new payload goes out. With two connections and
                // one cached message, the first connection gets the cached message and then the
                // new one. The second gets only the new one, because the flush has already emptied
                // the cache.
                await CheckUnsentMessages(hubClients, payload.SessionId, item);
                _logger.LogDebug("Session" + payload.SessionId + " : sending message " + JsonSerializer.Serialize(payload));

                await hubClients.Client(item).ProcessMessage(payload, false);
            }
        }
    }

    public async Task NewConnection(IHubClients<IMessageHubClient> hubClients, string sessionId, string connectionId)
    {
        _logger.LogInformation(sessionId + " " + connectionId + " connected");

        _connectionManager.AddConnection(sessionId, connectionId);

        // The connection is registered first, so a payload routed during the flush goes live
        // rather than into the cache.
        await CheckUnsentMessages(hubClients, sessionId, connectionId);
    }

    private async Task CheckUnsentMessages(IHubClients<IMessageHubClient> hubClients, string sessionId, string connectionId)
    {
        var messagesWaitingToBeSent = _messageManager.GetMessages(sessionId);
        foreach (var message in messagesWaitingToBeSent)
        {
            _logger.LogDebug("Session" + sessionId + " : Sending message " + JsonSerializer.Serialize(message));
            // A cached message is removed only after its send completes. If a send throws, that
            // message and the ones after it stay cached for the next flush.
            await hubClients.Client(connectionId).ProcessMessage(message.Payload, false);
            _messageManager.RemoveMessage(message.MessageId);
        }
    }

    public void EndConnection(string connectionId)
    {
        _logger.LogInformation(connectionId + " disconnected");

        // Cached messages are not touched on disconnect.
        _connectionManager.RemoveConnection(connectionId);
    }
}
