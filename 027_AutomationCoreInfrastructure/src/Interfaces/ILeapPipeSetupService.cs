namespace AutomationCore.Infrastructure.Interfaces;

/// <summary>
/// Interface to set up the Named Pipe used to exchange with NordeDor
/// </summary>
public interface ILeapPipeSetupService
{
    /// <summary>
    /// Add event to listen for named pipes messages
    /// </summary>
    void RegisterMessageReceivedPipeEvent();

    /// <summary>
    /// Start listening on the named pipe
    /// </summary>
    void StartLeapPipe();
}
