/*
 * Applies matter status changes carried in the message XML to the matter list. The XML is parsed
 * into a MatterStatusUpdates object, and its status list is passed to the matter list repository
 * in one call.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using System;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Messaging 
{
    /// <summary>
    /// Update matterlist file with matter status
    /// </summary>
    class MatterStatusUpdatesMessageHandler : IMessageHandler
    {
        private readonly IMatterListRepository _matterListRepository;

        /// <summary>
        /// The parameterless constructor always uses the file-based matter list repository. The
        /// other constructor stores its argument without a null check.
        /// </summary>
        public MatterStatusUpdatesMessageHandler() : this(new FileMatterListRepository())
        {
        }

        public MatterStatusUpdatesMessageHandler(IMatterListRepository matterListRepository)
        {
            _matterListRepository = matterListRepository;
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.MatterStatusUpdates;
        }

        public void Handle(Message message)
        {
            if (message == null)
            {
                throw new ArgumentNullException("message couldn't be null");
            }
            var updates = new MatterStatusUpdates(XElement.Parse(message.MessageXml));

            var matterStatusList = updates.MatterStatusList;

            // An empty list skips the repository, so nothing is written when no statuses arrived.
            if (matterStatusList.Count > 0)
            {
                _matterListRepository.UpdateMattersStatuses(matterStatusList);
            }
        }
    }
}
