/*
 * Outgoing message model that can project itself into the smaller PubnubWriteMessage payload.
 */
using System;
using System.Collections.Generic;

namespace Leap.SyncMessage.Common.Models.Write
{
    public class Message : BaseMessage, IPubnubMessage
    {
        public Guid? ParentRecordId { get; set; }
        public IEnumerable<Guid> InstanceIds { get; set; }
        /// <summary>
        /// The payload gets the type name, both record ids and the instance ids; firm, instance,
        /// XML and file fields are left out. MessageType is written as the enum member name through
        /// ToString.
        /// </summary>
        public virtual PubnubWriteMessage ToPubnubMessage()
        {
            return new PubnubWriteMessage
                   {
                       MessageType = MessageType.ToString(), RecordId = RecordId, ParentRecordId = ParentRecordId , InstanceIds = InstanceIds
                   };
        }
    }

    public class PubnubWriteMessage
    {
        public string MessageType { get; set; }
        public Guid? RecordId { get; set; } = null;

        public Guid? ParentRecordId { get; set; }
        public IEnumerable<Guid> InstanceIds { get; set; }
    }
}
