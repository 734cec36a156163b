/*
 * Removes a document, named by the message's docId attribute, from the document list of the matter
 * named by its oldMatterId attribute; the list fires a change notification for the removal.
 */
using System;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Messaging
{
    class RemoveFromDocListMessageHandler : AbstractMessageHandler
    {
        public RemoveFromDocListMessageHandler() : base(MessageType.RemoveFromDocList) { }

        public override void Handle(Message message)
        {
            // A null message or malformed XML throws here.
            var xml = XElement.Parse(message.MessageXml);
            var docId = xml.GetAttr<Guid>("docId");
            var docList = new MatterDocList(xml.GetAttr<Guid>("oldMatterId"));
            docList.RemoveAndFireChangeNotification(docId);
        }
    }
}
