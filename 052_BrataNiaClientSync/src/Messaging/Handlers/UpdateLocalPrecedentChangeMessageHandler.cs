/*
 * Records a local precedent change from a message. It parses the change, saves it, adds it to the
 * list and fires a change notification, in that order. When none is passed, the repository is
 * resolved from the ObjectBuilderFactory builder.
 */
using System.Xml.Linq;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateLocalPrecedentChangeMessageHandler : AbstractMessageHandler
    {
        private readonly ILocalPrecedentChangeRepository _repository;
        public UpdateLocalPrecedentChangeMessageHandler():
            this(null)
        {
        }

        public UpdateLocalPrecedentChangeMessageHandler(ILocalPrecedentChangeRepository repository)
            :base(MessageType.UpdateLocalPrecedentChange)
        {
            _repository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ILocalPrecedentChangeRepository>();
        }

        public override void Handle(Message message)
        {
            // There is no catch here, so a failing step stops the later ones. For example, if
            // AddToList throws, the change is already saved but no notification is fired.
            var change = new LocalPrecedentChange(XElement.Parse(message.MessageXml));
            _repository.Save(change);
            _repository.AddToList(change);
            _repository.FireChangeNotification(change);
        }
    }
}
