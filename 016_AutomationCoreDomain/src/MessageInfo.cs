/*
 * Pairs a Guid message id and session id with an automation payload.
 */
namespace AutomationCore.Domain
{
    public class MessageInfo
    {
        public Guid MessageId { get; set; }
        public string SessionId { get; set; }
        public AutomationCorePayload Payload { get; set; }
    }
}
