/*
 * Parses a MatterDocFolder from an UpdateMatterDocFolder message's XML and saves it through the
 * matter repository, which defaults to a FileMatterRepository.
 */
using System.Xml.Linq;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateMatterDocFolderMessageHandler:AbstractMessageHandler
    {
        private readonly IMatterRepository _matterRepo;

        public UpdateMatterDocFolderMessageHandler():
            this(null)
        {
        }

        public UpdateMatterDocFolderMessageHandler(IMatterRepository matterRepo):
            base(MessageType.UpdateMatterDocFolder)
        {
            _matterRepo =  matterRepo ?? new FileMatterRepository();
        }

        public override void Handle(Message message)
        {
            // Parse and save exceptions propagate to the caller; nothing here catches them.
            var folder = new MatterDocFolder(XElement.Parse(message.MessageXml));
            _matterRepo.SaveMatterDocFolder(folder);
        }
    }
}
