/*
 * Turns a matter-list-entry sync message into a MatterListEntry built from the message's XML. It
 * hands that entry to a matter list repository, which saves it and raises a change notification.
 * The repository is the one injected or, when null is passed or the parameterless constructor is
 * used, a new FileMatterListRepository.
 */
using System;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class MatterListEntryMessageHandler: IMessageHandler
    {
        public MatterListEntryMessageHandler():this((IMatterListRepository)null)
        {
        }

        public MatterListEntryMessageHandler(IMatterListRepository matterListRepository)
        {
            Repository = matterListRepository ?? new FileMatterListRepository();
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.MatterListEntry;
        }

        public void Handle(Message message)
        {
            // A null message throws ArgumentNullException and any type other than MatterListEntry
            // throws InvalidOperationException, both before parsing, so a misrouted message never
            // reaches the repository.
            if (message == null) throw new ArgumentNullException("message");
            if (!CanHandle(message.MessageType))
                throw new InvalidOperationException("MatterListEntryMessgaeHandler can not handle " + message.MessageType);

            var xml = XElement.Parse(message.MessageXml);
            var matter = MatterListEntry.FromXml(xml);
            Repository.SaveMatterListEntryAndFireChangeNotification(matter);
        }

        private IMatterListRepository Repository { get; set; }
    }
}
