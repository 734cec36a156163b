/*
 * Parses branch info from an UpdateBranchInfo message's XML and saves it through the common data
 * repository, which is the injected one or a new FileCommonLeapDataRepository.
 */
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateBranchInfoMessageHandler:AbstractMessageHandler
    {
        private readonly ICommonLeapDataRepository _repository;
        public UpdateBranchInfoMessageHandler(): this((ICommonLeapDataRepository)null)
        {            
        }

        public UpdateBranchInfoMessageHandler(ICommonLeapDataRepository repository)
            :base(MessageType.UpdateBranchInfo)
        {
            _repository = repository ?? new FileCommonLeapDataRepository();
        }

        public override void Handle(Message message)
        {
            // Handle does no null or type check of its own, so a null message or unparseable XML
            // throws to the caller and nothing is saved.
            var branchInfo = new BranchInfo(XElement.Parse(message.MessageXml));
            _repository.SaveBranch(branchInfo);
        }
    }
}
