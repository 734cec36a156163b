/*
 * Stores a custom precedent received in a message. It parses the precedent from the message XML,
 * saves it, derives a list entry from it, saves that entry to the list and fires a change
 * notification with it. Because these steps run in this order, the notification is sent only after
 * both saves succeed. Every exception is logged with this class's own logger and not rethrown.
 */
using System;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateCustomPrecedentMessageHandler:AbstractMessageHandler
    {
        private readonly ICustomPrecedentRepository _customPrecedentRepository;
        private readonly ILog _log = LogManager.GetLogger("UpdateCustomPrecedentMessageHandler");

        public UpdateCustomPrecedentMessageHandler():
            this((ICustomPrecedentRepository)null)
        {
        }
        public UpdateCustomPrecedentMessageHandler(ICustomPrecedentRepository customPrecedentRepository):
            base(MessageType.UpdateCustomPrecedent)
        {
            _customPrecedentRepository = customPrecedentRepository ?? new FileCustomPrecedentRepository();
        }

        public override void Handle(Message message)
        {
            try
            {
                // A null MessageXml becomes an explicit InvalidOperationException, which the catch
                // below logs instead of rethrowing.
                if (message.MessageXml == null)
                    throw new InvalidOperationException("UpdateCustomPrecedent should be a sync XML message");

                var customPrecedent = new CustomPrecedent(XElement.Parse(message.MessageXml));

                _customPrecedentRepository.SaveCustomPrecedent(customPrecedent);
                // The same list entry instance is stored and then passed to the notification.
                var listEntry = customPrecedent.CreateListEntry();
                _customPrecedentRepository.SaveToList(listEntry);
                _customPrecedentRepository.FireChangeNotification(listEntry);
            }
            catch (System.Exception e)
            {
                _log.Error(e);
            }
        }
    }
}
