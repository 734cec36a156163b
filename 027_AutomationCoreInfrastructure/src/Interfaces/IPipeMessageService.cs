namespace AutomationCore.Infrastructure.Interfaces;

/// <summary>
/// Interface to facilitate connection to Named Pipe
/// </summary>
public interface IPipeMessageService
{
    /// <summary>
    /// Start listening for named pipe requests
    /// </summary>
    void Start();

    /// <summary>
    /// Send messages to LDPipe
    /// </summary>
    /// <param name="message">String message</param>
    void SendMessage(string message);

    /// <summary>
    /// Raised when a message is received from LDPipe
    /// </summary>
    public event EventHandler<string> MessageReceived;
}
