/*
 * Parses a Container from an UpdateCustomContainer message's XML and saves it with the flag true
 * through a container repository, which defaults to FileContainerRepository.
 */
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateCustomContainerMessageHandler : AbstractMessageHandler
    {
        private readonly IContainerRepository _containerRepository;
        public UpdateCustomContainerMessageHandler()
            : this((IContainerRepository)null)
        {
        }

        public UpdateCustomContainerMessageHandler(IContainerRepository containerRepository)
            : base(MessageType.UpdateCustomContainer)
        {
            _containerRepository = containerRepository ?? new FileContainerRepository();
        }

        public override void Handle(Message message)
        {
            // Any exception from parsing or saving, including a null message, is logged through
            // the inherited Log and swallowed, so Handle returns normally to its caller.
            try
            {
                var container = new Container(XElement.Parse(message.MessageXml));
                _containerRepository.Save(container, true);
            }
            catch (System.Exception e)
            {
                Log.Error(e);
            }
        }
    }
}
