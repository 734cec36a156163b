/*
 * Handles UpdateMatterTypes messages, which name a remote file. The handler downloads that zip
 * into the current context's sync folder and extracts it there. It then raises a
 * SyncFileReceivedEvent for the path of the archive's first entry. A missing file name or an
 * uninitialised firm id is logged, and then no event is raised.
 */
using System.IO;
using System.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Handler;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateMatterTypesMessageHandler : AbstractMessageHandler
    {
        private readonly ISyncFileService _fileService;
        private readonly ICompressionService _compressionService;

        public UpdateMatterTypesMessageHandler() : this(null, null)
        {
        }

        public UpdateMatterTypesMessageHandler(ISyncFileService fileService, ICompressionService compressionService) :
            base(MessageType.UpdateMatterTypes)
        {
            _fileService = fileService ?? new SyncFileService();
            _compressionService = compressionService ?? new CompressionService();
        }

        public override void Handle(Message message)
        {
            var remoteFile = message.MessageFile;

            // A null, empty or whitespace MessageFile is logged and ignored, and Handle returns
            // normally.
            if (string.IsNullOrWhiteSpace(remoteFile))
            {
                Log.Error("UpdateMatterTypes message does not have a file.");
                return;
            }

            var file = GetSyncFile(remoteFile);

            // GetSyncFile returns null after logging each of its failure cases, so no event is
            // raised then.
            if (file != null)
            {
                DomainEvents.RaiseEvent(new SyncFileReceivedEvent(file));
            }
        }

        private SyncFile GetSyncFile(string remoteFile)
        {
            IContext context = ContextManager.CurrentContext;
            var currentSyncFolder = context.Storage.SyncFolder;
            var fileName = Path.GetFileName(remoteFile);
            if (fileName == null)
            {
                Log.Error("get file name of " + remoteFile + " returns null.");
                return null;
            }
            // The local zip keeps only the remote file's name. For example, remote "a/b/x.zip"
            // becomes "x.zip" in the sync folder.
            var localZipFile = Path.Combine(context.Storage.SyncFolder, fileName);

            // The firm id is checked before downloading because DownloadFile needs its value.
            if (!context.FirmId.HasValue)
            {
                Log.Error("Client context FirmId has not been initialized.");
                return null;
            }

            _fileService.DownloadFile(context.FirmId.Value, remoteFile, localZipFile);
            // Only the first entry's name is used for the returned SyncFile; First throws
            // InvalidOperationException on an archive with no entries.
            var entries = _compressionService.GetEntries(localZipFile);
            var entryName = entries.First();
            _compressionService.Unzip(localZipFile, currentSyncFolder, true);

            // The path is the sync folder joined with the entry name. For example, an entry
            // "types.xml" becomes "<SyncFolder>\types.xml".
            return new SyncFile(Path.Combine(currentSyncFolder, entryName));
        }
    }
}
