/*
 * Shared message fields inherited by the read and write Message models; only RecordId is optional
 * among the ids.
 */
using System;

namespace Leap.SyncMessage.Common.Models
{
    public abstract class BaseMessage
    {
        public MessageType MessageType { get; set; }
        public Guid FirmId { get; set; }
        public Guid InstanceId { get; set; }
        public Guid? RecordId { get; set; }
        public string MessageXml { get; set; }
        public string MessageFile { get; set; }
        
    }
}
