using AutomationCore.Domain;
using Microsoft.AspNetCore.SignalR;

namespace AutomationCore.Infrastructure.Interfaces;

/// <summary>
/// Interface to encapsulate message processing from Automation Core Lambdas and NordeDor
/// </summary>
public interface IAutomationCoreProcessService
{
    /// <summary>
    /// sendToLD selects the direction: true sends to the desktop client, false to web clients.
    /// </summary>
    public Task ProcessMessage(IHubClients<IMessageHubClient> hubClient, AutomationCorePayload payload, bool sendToLD);
}
