/*
 * Handles ContentDatabaseSync messages by passing the file attached to the message to the content
 * database repository, which downloads the content database.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Handler;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging
{
    internal class ContentDatabaseMessageHandler: IMessageHandler
    {
        private readonly IContentDatabaseRepository _contentDatabaseRepository;

        public ContentDatabaseMessageHandler() : this(null)
        {
        }

        public ContentDatabaseMessageHandler(IContentDatabaseRepository contentDatabaseRepository)
        {
            // A null repository, as the parameterless constructor passes, is resolved from the
            // object builder.
            _contentDatabaseRepository = contentDatabaseRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IContentDatabaseRepository>();
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.ContentDatabaseSync;
        }

        public void Handle(Message message)
        {
            // This check on the message runs before MessageFile is read by the repository.
            SyncMessageHelper.EnsureSyncFileMessage(message);

            _contentDatabaseRepository.DownloadContentDatabase(message.MessageFile);
        }
    }
}
