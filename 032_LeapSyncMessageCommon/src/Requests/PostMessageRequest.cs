/*
 * Base for requests that post a message. Subclasses fix the message type, discard type and
 * receiver, and may supply XML. ToMessage, GetDiscardType and ShouldNotify derive their results
 * from these.
 */
using System;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;
using Leap.SyncMessage.Common.Services;
using static Leap.SyncMessage.Common.Helper.XmlHelper;

namespace Leap.SyncMessage.Common.Requests
{
    public abstract class PostMessageRequest : MessageRequest
    {
        protected abstract MessageType MessageType { get; }
        protected abstract DiscardType DiscardType { get; }

        public Guid FirmId { get; set; }
        /// <summary>
        /// Null by default. Types that keep it null skip the XML check in GetDiscardType.
        /// </summary>
        protected virtual string MessageXml => null;
        protected virtual bool Notify => true;

        public virtual Message ToMessage()
        {
            return new Message
            {
                FirmId = FirmId,
                MessageType = MessageType,
                MessageXml = MessageXml
            };
        }
        public abstract MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder);

        public override void Validate()
        {
            if (FirmId == Guid.Empty)
                throw new BadDataException("FirmId must not be empty.");
        }

        public DiscardType GetDiscardType()
        {
            // Example: RecordIdAndMessageType with XML whose root IsNew accepts gives None. With
            // null XML or a None type, the declared type comes back without any parsing.
            if (DiscardType != DiscardType.None && !string.IsNullOrWhiteSpace(MessageXml)
                && IsNew(XElement.Parse(MessageXml)))
            {
                return DiscardType.None;
            }
            
            return DiscardType;
        }

        public bool ShouldNotify()
        {
            return Notify;
        }
    }
}
