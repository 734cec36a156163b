/*
 * Applies matter access-control updates from the message XML to both the matter list and the
 * individual matter store. The XML is parsed into MatterAclUpdates. Its list goes first to the
 * matter list repository and then to the matter repository.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Messaging 
{
    /// <summary>
    /// Update matter list and matters with matter ACL
    /// </summary>
    class UpdateMattersAclMessageHandler : IMessageHandler
    {
        private readonly IMatterListRepository _matterListRepository;
        private readonly IMatterRepository _matterRepository;
        /// <summary>
        /// The parameterless constructor uses file-based repositories for both stores. The other
        /// constructor stores its arguments without null checks.
        /// </summary>
        public UpdateMattersAclMessageHandler() : this(new FileMatterListRepository(), new FileMatterRepository())
        {
        }

        public UpdateMattersAclMessageHandler(IMatterListRepository matterListRepository, IMatterRepository matterRepository)
        {
            _matterListRepository = matterListRepository;
            _matterRepository = matterRepository;
        }

        public bool CanHandle(MessageType messageType)
        {
            // This handler is selected by the InformationSecurityUser message type.
            return messageType == MessageType.InformationSecurityUser;
        }

        public void Handle(Message message)
        {
            if (message == null)
            {
                throw new ArgumentNullException("message cannot be null");
            }
            // Null XML is rejected here. Empty text still reaches XElement.Parse and fails there
            // with a parse exception.
            if(message.MessageXml == null)
            {
                throw new ArgumentNullException("MessageXml cannot be null");
            }

            var updates = new MatterAclUpdates(XElement.Parse(message.MessageXml));

            List<MatterAcl> matterAclList = updates.MatterAclList;

            // An empty list writes nothing. Otherwise both stores receive the same list in this
            // order, and a failure in the first stops the second update.
            if (matterAclList.Count > 0)
            {
                _matterListRepository.UpdateMattersAcl(matterAclList);
                _matterRepository.UpdateMattersAcl(matterAclList);
            }
        }
    }
}
