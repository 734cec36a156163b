/*
 * Data holder for one automation message with identifiers, an action name and an untyped body.
 */
namespace AutomationCore.Domain
{
    public class AutomationCorePayload
    {
        public string Source { get; set; }
        /// <summary>
        /// Object initializers must set SessionId, RequestId and Action.
        /// </summary>
        public required string SessionId { get; set; }
        public required string RequestId { get; set; }
        public required string Action { get; set; }
        
        public object Payload { get; set; }
    }
}
