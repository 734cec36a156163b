/*
 * Stores an options section sent in the message XML. Handle parses the XML and passes it to the
 * option repository's AddOrUpdateSection with true as the second argument. The repository comes
 * from the shared object builder when none is supplied.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Repositories;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Messaging
{
    class OptionsXmlMessageHandler : AbstractMessageHandler
    {
        private readonly IOptionRepository _repo;
        public OptionsXmlMessageHandler() : this(null)
        {
        }

        public OptionsXmlMessageHandler(IOptionRepository repo)
            : base(MessageType.OptionsXml)
        {
            _repo = repo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IOptionRepository>();
        }

        public override void Handle(Message message)
        {
             _repo.AddOrUpdateSection(XElement.Parse(message.MessageXml), true);
        }
    }
}
