/*
 * Message as read back, adding its id, description, creation time and optional publish time and
 * count to the shared fields.
 */
using System;

namespace Leap.SyncMessage.Common.Models.Read
{
    public class Message : BaseMessage
    {
        public Guid MessageId { get; set; }
        public string Description { get; set; }
        public DateTime CreateDate { get; set; }
        public DateTime? PublishDate { get; set; }
        public int? PublishCount { get; set; }
    }
}
