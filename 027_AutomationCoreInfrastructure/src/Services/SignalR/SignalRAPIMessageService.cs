/*
 * Lets code outside the hub, such as an API, send payloads. It uses the injected hub context's
 * Clients and passes payloads through the same process service path the hub uses.
 */
using AutomationCore.Application;
using AutomationCore.Infrastructure.Interfaces;
using AutomationCore.Infrastructure.Services.SignalR;
using Microsoft.AspNetCore.SignalR;
using AutomationCore.Domain;
using System.Text.Json;
using Microsoft.Extensions.Logging;

namespace AutomationCore.Infrastructure.Services.SignalR;
public class SignalRAPIMessageService : IAPIMessageService
{
    private IHubContext<AutomationHub, IMessageHubClient>? _messageHub;
    private IAutomationCoreProcessService _processService;
    private readonly ILogger<SignalRAPIMessageService> _logger;

    public SignalRAPIMessageService(IHubContext<AutomationHub, IMessageHubClient> messageHub, IAutomationCoreProcessService processService, ILogger<SignalRAPIMessageService> logger)
    {
        _messageHub = messageHub;
        _processService = processService;
        _logger = logger;
    }

    public async Task SendMessage(AutomationCorePayload payload, bool sendToLD)
    {
        // The whole payload is serialized into the log on every call.
        _logger.LogInformation("SendMessage : Session" + payload.SessionId + " : sending message " + JsonSerializer.Serialize(payload));

        // Unlike a call through the hub, Source is not defaulted here.
        await _processService.ProcessMessage(_messageHub.Clients, payload, sendToLD);
    }
}
