/*
 * Applies an AccPreferences sync message by parsing its XML payload and passing the resulting
 * element to the option repository's AddOrUpdateSection with the flag set to true.
 */
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging
{
    internal class AccPreferencesMessageHandler : IMessageHandler
    {
        private readonly IOptionRepository _repo;

        public AccPreferencesMessageHandler() :this(null)
        {

        }

        public AccPreferencesMessageHandler(IOptionRepository repo)
        {
            // A null repository, as the parameterless constructor passes, is resolved from the
            // object builder instead.
            _repo = repo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IOptionRepository>();
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.AccPreferences;
        }


        public void Handle(Message message)
        {

            // XElement.Parse throws on malformed XML, so a bad payload fails before the repository
            // is called.
            XElement sectionXml = XElement.Parse(message.MessageXml);
            _repo.AddOrUpdateSection(sectionXml, true);
      
        }
    }
}
