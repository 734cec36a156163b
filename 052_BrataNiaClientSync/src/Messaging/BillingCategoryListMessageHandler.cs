/*
 * Applies a BillingCategoryList sync message by parsing its XML payload and handing the element to
 * the option repository's AddOrUpdateSection with the flag set to true.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Repositories;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Messaging
{
    internal class BillingCategoryListMessageHandler : IMessageHandler
    {
        private readonly IOptionRepository _repo;

        public BillingCategoryListMessageHandler() :this(null)
        {

        }

        public BillingCategoryListMessageHandler(IOptionRepository repo)
        {
            // The parameterless constructor passes null, which resolves the repository from the
            // object builder.
            _repo = repo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IOptionRepository>();
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.BillingCategoryList;
        }

        public void Handle(Message message)
        {
            // Malformed XML makes XElement.Parse throw before the repository is called.
            XElement sectionXml = XElement.Parse(message.MessageXml);
            _repo.AddOrUpdateSection(sectionXml, true);
        }
    }
}
