/*
 * Input for a send command: session, request and action are required, while the payload object may
 * be null.
 */
namespace AutomationCore.Application.Commands
{
    public class SendMessageRequest
    {
        public required string SessionId { get; set; }

        public required string RequestId { get; set; }

        public required string Action { get; set; }

        public object? Payload { get; set; }

        public bool SendToLD { get; set; }
    }
}
