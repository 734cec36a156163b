using AutomationCore.Domain;

namespace AutomationCore.Infrastructure.Interfaces;

/// <summary>
/// Interface to manage Messages sent from LD to AP and Vice Versa
/// </summary>
public interface IMessageCacheManager
{
    /// <summary>
    /// Add messages to managed dictionary
    /// </summary>
    /// <param name="sessionId">LD or Test User SessionId</param>
    /// <param name="payload">Message payload</param>
    void AddMessage(string sessionId, AutomationCorePayload payload);

    /// <summary>
    /// Get remaining messages by SessionId
    /// </summary>
    /// <param name="sessionId">Sender</param>
    List<MessageInfo> GetMessages(string sessionId);

    /// <summary>
    /// Remove actioned Message (either Deleting Task or Evaluating Task)
    /// </summary>
    void RemoveMessage(Guid MessageId);
}
