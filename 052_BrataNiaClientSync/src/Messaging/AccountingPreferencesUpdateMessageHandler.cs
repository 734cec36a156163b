using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Messaging
{
    class AccountingPreferencesUpdateMessageHandler : IMessageHandler
    {
        private readonly ITimesheetRepository _repo;
        public AccountingPreferencesUpdateMessageHandler()
            : this(null)
        {
        }

        public AccountingPreferencesUpdateMessageHandler(ITimesheetRepository repo)
        {
            _repo = repo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ITimesheetRepository>();
        }

        /// <summary>
        /// Check whether the given message is handled by handler
        /// </summary>
        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.AccountingPreference;
        }

        /// <summary>
        /// Handle the message by saving the accounting preferences from its xml
        /// </summary>
        /// <param name="message">Message</param>
        public void Handle(Message message)
        {
            _repo.SaveAccountingPreferences(new AccountingPreferences(XElement.Parse(message.MessageXml)));
        }
    }
}
