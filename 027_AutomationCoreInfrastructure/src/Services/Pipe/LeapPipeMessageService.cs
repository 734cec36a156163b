using AutomationCore.Domain;
using AutomationCore.Infrastructure.Interfaces;
using Microsoft.Extensions.Logging;

namespace AutomationCore.Infrastructure.Services.Pipe;

/// <summary>
/// Connects the application to the pipe transport. Outgoing text goes to a BackgroundPipeClient
/// that writes to a pipe named from PipeIn, the machine name and the user name. Incoming text
/// arrives through a LeapPipeServer listening on PipeOut. SendMessage only queues, so nothing is
/// written until Start has launched the client thread.
/// </summary>
public class LeapPipeMessageService : IPipeMessageService
{
    /// <summary>
    /// 60 seconds, that is 60000 ms, is allowed for each connection attempt.
    /// </summary>
    private readonly int _defaultTimeOut = (int)TimeSpan.FromSeconds(60).TotalMilliseconds;

    private readonly BackgroundPipeClient _autoClient;
    private readonly string _autoToPipeName;

    private readonly LeapPipeServer _autoPipeServer;
    private readonly string _autoPipeServerName;

    private ILogger<LeapPipeMessageService> _logger;

    public LeapPipeMessageService(AutomationCoreSettings settings, ILogger<LeapPipeMessageService> logger)
    {
        _autoToPipeName = BuildPipeName(settings.PipeIn);
        _autoPipeServerName = settings.PipeOut;

        _autoClient = new BackgroundPipeClient(".", _autoToPipeName, _defaultTimeOut);

        _autoPipeServer = new LeapPipeServer(_autoPipeServerName);

        _logger = logger;
    }

    /// <summary>
    /// A prefix of "PipeIn" on machine M for user U gives "PipeIn_M_U".
    /// </summary>
    private string BuildPipeName(string prefix) => $"{prefix}_{Environment.MachineName}_{Environment.UserName}";
    public void SendMessage(string message)
    {
        _autoClient.QueueRequest(message);
    }

    /// <summary>
    /// Only the parts that are not already running are started, so calling this again is harmless.
    /// A failure is logged and not rethrown.
    /// </summary>
    public void Start()
    {
        try
        {
            if (!_autoClient.IsRunning)
            {
                _autoClient.Start();
                _logger.LogInformation("PIPEIN : " + _autoToPipeName + " started");
            }

            if (!_autoPipeServer.IsRunning)
            {
                _autoPipeServer.Start();
                _logger.LogInformation("PIPEOUT : " + _autoPipeServerName + " started");
            }
        }
        catch (Exception pipe)
        {
            _logger.LogError(pipe, "There were issues running thepipe server");
        }
    }

    /// <summary>
    /// Handlers attach straight to the server's event, so they run wherever the server raises it.
    /// </summary>
    public event EventHandler<string>? MessageReceived
    {
        add => _autoPipeServer.MessageReceived += value;
        remove => _autoPipeServer.MessageReceived -= value;
    }
}
