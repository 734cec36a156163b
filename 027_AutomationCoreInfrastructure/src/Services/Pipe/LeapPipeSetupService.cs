/*
 * Connects the named pipe to message processing. RegisterMessageReceivedPipeEvent subscribes a
 * handler to the pipe service's MessageReceived event, and StartLeapPipe starts the pipe. Each
 * received string is read as JSON into an AutomationCorePayload and passed to the process service
 * with the hub's clients and sendToLD set to false.
 */
using AutomationCore.Domain;
using AutomationCore.Infrastructure.Interfaces;
using AutomationCore.Infrastructure.Services.SignalR;
using Microsoft.AspNetCore.SignalR;
using Microsoft.Extensions.Logging;
using System.Text.Json;

namespace AutomationCore.Infrastructure.Services.Pipe;

/// <summary>
/// Methods to facilitate connection to the Named Pipe
/// The Pipe is used to exchange with NordeDor
/// </summary>
public class LeapPipeSetupService : ILeapPipeSetupService
{
    private readonly IPipeMessageService _pipeMessageService;
    private IHubContext<AutomationHub, IMessageHubClient> _messageHub;
    private IAutomationCoreProcessService _processService;
    private ILogger<LeapPipeSetupService> _logger;
    /// <summary>
    /// Case-insensitive matching lets JSON property names in any casing bind to the payload's
    /// properties.
    /// </summary>
    JsonSerializerOptions options = new JsonSerializerOptions()
    {
        PropertyNameCaseInsensitive = true
    };

    public LeapPipeSetupService(
    IHubContext<AutomationHub, IMessageHubClient> messageHub,
    IPipeMessageService pipeMessageService,
    IAutomationCoreProcessService processService,
    ILogger<LeapPipeSetupService> logger
    )
    {
        _pipeMessageService = pipeMessageService;
        _messageHub = messageHub;
        _processService = processService;
        _logger = logger;
    }

    /// <summary>
    /// Add event to listen for named pipes messages
    /// </summary>
    public void RegisterMessageReceivedPipeEvent()
    {
        // Unsubscribing first means repeated calls still leave a single subscription, so each
        // message is handled once.
        _pipeMessageService.MessageReceived -= MessageReceivedFromPipe;
        _pipeMessageService.MessageReceived += MessageReceivedFromPipe;
    }

    public void StartLeapPipe()
    {
        _pipeMessageService.Start();
    }

    /// <summary>
    /// An async void event handler: nothing awaits it, so any failure in parsing or processing is
    /// caught and logged here.
    /// </summary>
    private async void MessageReceivedFromPipe(object args, string e)
    {
        _logger.LogDebug("received {e} from Named Pipes", e);
        try
        {
            var payload = JsonSerializer.Deserialize<AutomationCorePayload>(e, options);
            // Payloads that arrive with a blank Source are attributed to "nordeDor".
            payload.Source = string.IsNullOrWhiteSpace(payload.Source) ? "nordeDor" : payload.Source;
            await _processService.ProcessMessage(_messageHub.Clients, payload, sendToLD: false);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, nameof(MessageReceivedFromPipe));
        }
    }
}
