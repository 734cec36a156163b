/*
 * Removes the precedent profiles named in a RemoveSubscription message. The Id attribute of each
 * Profile element in the message XML is collected, and the repository first drops those profiles
 * from its list, then removes the profiles themselves. Any precedent file paths returned by that
 * removal are queued on the communicator as a single file-change message.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Messaging
{
    internal class RemoveSusbcriptionMessageHandler : AbstractMessageHandler
    {
        private readonly IPrecedentRepository _repo;
        private readonly INordeDorCommunicator _nordeDorCommunicator;

        public RemoveSusbcriptionMessageHandler() : this(null) { }

        public RemoveSusbcriptionMessageHandler(IPrecedentRepository repo)
            : base(MessageType.RemoveSubscription)
        {
            _repo = repo ?? new FilePrecedentRepository();
            // The communicator is always resolved from the object builder; only the repository can
            // be passed in.
            _nordeDorCommunicator = ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        public override void Handle(Message message)
        {
            var removedIds = XElement.Parse(message.MessageXml)
                .FindMany("Profile")
                .Select(e => e.GetAttr<string>("Id"))
                .ToList();
            
            var log = LogManager.GetLogger("RemoveSubscriptionMessageHandler");
            // The raw XML is logged before the empty check, so messages without profiles are
            // logged too.
            log.Info(message.MessageXml);

            // Without any profile ids, neither repository call runs and nothing is queued.
            if (!removedIds.Any())
                return;

            _repo.RemovePrecedentProfilesFromList(removedIds);

            List<string> precedentPaths = _repo.RemovePrecedentProfiles(removedIds);

            // When no precedent paths come back, no file-change message is queued.
            if (precedentPaths.Any())
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage()
                    {
                        Action = Action.FileChange,
                        FilePaths = precedentPaths
                    }
                );
            }
        }
    }
}
