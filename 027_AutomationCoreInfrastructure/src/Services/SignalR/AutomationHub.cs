/*
 * Acts as the SignalR hub that browser clients connect to. A connection that supplies a sessionId
 * query value is registered under that session, and any messages cached for the session are sent
 * to it at once. Client calls to ProcessMessage go to the process service with the hub's Clients.
 * A disconnect removes the connection from the session map.
 */
using AutomationCore.Domain;
using AutomationCore.Infrastructure.Interfaces;
using Microsoft.AspNetCore.SignalR;

namespace AutomationCore.Infrastructure.Services.SignalR;

//https://learn.microsoft.com/en-us/aspnet/core/signalr/hubcontext?view=aspnetcore-7.0 for injecting into api
public class AutomationHub : Hub<IMessageHubClient>
{
    private readonly ISignalRService _hubservice;
    private readonly IAutomationCoreProcessService _automationCoreProcessService;

    public AutomationHub(ISignalRService hubservice, IAutomationCoreProcessService automationCoreProcessService)
    {
        _hubservice = hubservice;
        _automationCoreProcessService = automationCoreProcessService;
    }

    //Sent from clients
    public async Task ProcessMessage(AutomationCorePayload payload, bool sendToLD = false)
    {
        // A blank Source is replaced with "automationCore" before routing.
        payload.Source = String.IsNullOrWhiteSpace(payload.Source) ? "automationCore" : payload.Source;
        await _automationCoreProcessService.ProcessMessage(Clients, payload, sendToLD);
    }

    public override async Task OnConnectedAsync()
    {
        var context = Context.GetHttpContext();
        if (context != null)
        {
            var sessionIdString = context.Request.Query["sessionId"];
            // Connections without a sessionId are never registered, so session-addressed messages
            // never reach them.
            if (sessionIdString != Microsoft.Extensions.Primitives.StringValues.Empty)
            {
                var sessionIdFinal = sessionIdString.ToString();

                var connectionIdFinal = Context.ConnectionId;
                await _hubservice.NewConnection(Clients, sessionIdFinal, connectionIdFinal);
            }
        }
        // The base call runs whether or not the connection was registered.
        await base.OnConnectedAsync();
    }

    public override async Task OnDisconnectedAsync(Exception? exception)
    {
        // Every disconnect is removed by id; ids that were never registered are ignored.
        _hubservice.EndConnection(Context.ConnectionId);
        await base.OnDisconnectedAsync(exception);
    }
}
