using AutomationCore.Domain;
using Microsoft.AspNetCore.SignalR;

namespace AutomationCore.Infrastructure.Interfaces;

/// <summary>
/// SignalR service to manage connections in the Hub (SignalR)
/// </summary>
public interface ISignalRService
{
    /// <summary>
    /// Add a connection to be managed
    /// </summary>
    /// <param name="hubClients">SignalR Hub Clients Object</param>
    /// <param name="sessionId">Session from Angular or NordeDor</param>
    /// <param name="connectionId">SignalR Hub Connection Id</param>
    public Task NewConnection(IHubClients<IMessageHubClient> hubClients, string sessionId, string connectionId);

    /// <summary>
    /// Remove connnection from management
    /// </summary>
    /// <param name="connectionId">SignalR Hub Connection Id</param>
    void EndConnection(string connectionId);

    /// <summary>
    /// Send to Angular or NordeDor, cache any messages
    /// before disconnect
    /// Depends on payload SendToParam
    /// </summary>
    /// <param name="hubClient">SignalR Hub Clients Object</param>
    /// <param name="payload">Message Payload From Lambda or Angular Service </param>
    /// <param name="sendToLDPipe">Optional bool to send to LDPipe</param>
    Task SendMessage(IHubClients<IMessageHubClient> hubClient, AutomationCorePayload payload, bool sendToLDPipe = false);
}
