using AutomationCore.Domain;

namespace AutomationCore.Infrastructure.Interfaces;

/// <summary>
/// Signal R Methods to be implemented by App Client
/// </summary>
public interface IMessageHubClient
{
    /// <summary>
    /// Process Message sent via Signal R
    /// Will either send payload to NordeDor or Angular Client
    /// (depending on source)
    /// </summary>
    /// <param name="payload">ElriZa Payload</param>
    /// <param name="sendToLD">if true, send to LD, if
    /// false send to Angular
    /// </param>
    public Task ProcessMessage(AutomationCorePayload payload, bool sendToLD = false);
}
