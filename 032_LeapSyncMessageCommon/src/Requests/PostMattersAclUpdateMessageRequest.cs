/*
 * Sends a matters ACL XML document to every instance of the firm. It uses a message subtype that
 * also carries the ids of the matters listed in the XML, and a Pubnub form that keeps those ids.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Helper;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostMattersAclUpdateMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string MattersAclXml { get; set; }

        protected override string ApiUrl => "api/v1/type/matters/acl";
        protected override MessageType MessageType => MessageType.UpdateMattersAcl;

        protected override DiscardType DiscardType => Requests.DiscardType.None;

        protected override string MessageXml => MattersAclXml;

        public override Message ToMessage()
        {
            // Reads the Id attribute of each Matter element as a Guid. XElement.Parse throws on
            // null or malformed XML, and Validate only rules out null and whitespace.
            List<Guid> matterIds = XmlHelper.FindMany(XElement.Parse(MessageXml), "Matter")
                .Select(matter => XmlHelper.GetAttr<Guid>(matter, "Id")).ToList();
            // This message is built directly instead of through base.ToMessage, so only these four
            // properties are set here.
            return new MatterAclMessage
            {
                FirmId = FirmId,
                MessageType = MessageType,
                MessageXml = MessageXml,
                MatterIds = matterIds
            };
        }

        public override void Validate()
        {
            base.Validate();

            if (string.IsNullOrWhiteSpace(MattersAclXml))
                throw new BadDataException("MattersAclXml must not be empty.");
        }
    }

    public class MatterAclMessage : Message
    {
        public List<Guid> MatterIds { get; set;}

        /// <summary>
        /// Copies the message type's name as a string, plus the ids, into the Pubnub form and adds
        /// MatterIds.
        /// </summary>
        public override PubnubWriteMessage ToPubnubMessage()
        {
            return new PubnubMatterAclMessage
            {
                MessageType = MessageType.ToString(),
                RecordId = RecordId,
                ParentRecordId = ParentRecordId,
                InstanceIds = InstanceIds,
                MatterIds = MatterIds
            };
        }
    }

    public class PubnubMatterAclMessage : PubnubWriteMessage
    {
        public List<Guid> MatterIds { get; set; }
    }
}
