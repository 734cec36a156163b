/*
 * Routes an incoming payload one of two ways. If it is bound for the pipe, it is serialized and
 * queued there. Otherwise it goes through the action step and is handed to the SignalR service,
 * which delivers it to the payload's session or caches it. The hub and the API message service
 * both call in here.
 */
using AutomationCore.Domain;
using AutomationCore.Infrastructure.Interfaces;
using System.Text.Json;
using Microsoft.Extensions.Logging;
using System.IO.Pipes;
using Microsoft.AspNetCore.SignalR;

namespace AutomationCore.Infrastructure.Services;

public class AutomationCoreProcessService : IAutomationCoreProcessService
{
    private readonly ISignalRService _hubservice;
    private readonly IPipeMessageService _pipeMessageService;

    public AutomationCoreProcessService(ISignalRService hubservice, IPipeMessageService pipeMessageService)
    {
        _hubservice = hubservice;
        _pipeMessageService = pipeMessageService;
    }

    public async Task ProcessMessage(IHubClients<IMessageHubClient> hubClient, AutomationCorePayload payload, bool sendToLD)
    {
        // Pipe-bound payloads are serialized with camelCase property names and never reach SignalR
        // clients.
        if (sendToLD)
        {
            _pipeMessageService.SendMessage(JsonSerializer.Serialize
                (payload, new JsonSerializerOptions() { PropertyNamingPolicy = JsonNamingPolicy.CamelCase }));
            return;
        }

        await processAction(payload);

        // The flag passed on here is always false, because the true case has already returned
        // above.
        await _hubservice.SendMessage(hubClient, payload, sendToLD);
    }


    private async Task processAction(AutomationCorePayload payload)
    {
        switch (payload.Action.ToLower())
        {
            case "opendocument":
                break;
            case "createdocument":
                break;
            default:
                break;
        }
    }

}
