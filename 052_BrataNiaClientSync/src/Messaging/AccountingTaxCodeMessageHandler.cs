using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Messaging
{
    class AccountingTaxCodeMessageHandler : IMessageHandler
    {
        private readonly ITimesheetRepository _repo;
        public AccountingTaxCodeMessageHandler()
            : this(null)
        {
        }

        public AccountingTaxCodeMessageHandler(ITimesheetRepository repo)
        {
            _repo = repo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ITimesheetRepository>();
        }

        /// <summary>
        /// Check whether the given message is handled by handler
        /// </summary>
        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.AccountingTaxCode;
        }

        /// <summary>
        /// Handle the message by saving the tax code from its xml
        /// </summary>
        /// <param name="message">Message</param>
        public void Handle(Message message)
        {
            _repo.SaveTaxCode(new TaxCode(XElement.Parse(message.MessageXml)));
        }
    }
}
