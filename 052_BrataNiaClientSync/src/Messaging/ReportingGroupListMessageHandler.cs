using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Messaging
{
    /// <summary>
    /// This message is received when admin updates group of reporting dates
    /// </summary>
    class ReportingGroupListMessageHandler : IMessageHandler
    {
        private readonly IOptionRepository _repo;
        public ReportingGroupListMessageHandler() : this(null)
        {
        }

        public ReportingGroupListMessageHandler(IOptionRepository repo)
        {
            _repo = repo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IOptionRepository>();
        }
        /// <summary>
        /// Check whether the given message is handled by handler
        /// </summary>
        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.ReportingGroupList;
        }
        /// <summary>
        /// Handle the message by adding or updating the section from its xml
        /// </summary>
        /// <param name="message">Message</param>
        public void Handle(Message message)
        {
            _repo.AddOrUpdateSection(XElement.Parse(message.MessageXml), true);
        }
    }
}
