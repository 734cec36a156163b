/*
 * Handles UpdateProfiles sync messages. The zip named in the message is downloaded into the
 * current context's sync folder, unpacked there, and the path of its first entry is passed to the
 * sync file manager. DownloadSyncFile requires a firm id in the current context, and UnzipSyncFile
 * deletes the zip whether or not extraction succeeds. Dependencies left null fall back to default
 * services.
 */
using Message = Leap.SyncMessage.Common.Models.Read.Message;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Runtime;
using BrataNia.Client.Sync.Services;
using BrataNia.Client.Sync.Helper;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Contracts.DataContracts;
using System;
using System.IO;
using System.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Messaging
{
    public class UpdateProfilesMessageHandler : AbstractMessageHandler
    {
        private readonly ISyncQueryService _queryService;
        private readonly ISyncFileService _fileService;
        private readonly ISyncFileManager _syncFileManager;
        private readonly ICompressionService _compressionService;

        // just to let ninject to resolve dependency;
        public UpdateProfilesMessageHandler()
            : this(null, null, null, null)
        { }

        private readonly ILog _log = LogManager.GetLogger("UpdateProfilesMessageHandler");

        public UpdateProfilesMessageHandler(ISyncQueryService queryService, ISyncFileService fileService, 
            ISyncFileManager syncFileManager, ICompressionService compressionService)
            : base(MessageType.UpdateProfiles)
        {
            _queryService = queryService ?? new SyncQueryService();
            _fileService = fileService ?? new SyncFileService();
            _syncFileManager = syncFileManager ?? SyncFileManager.GetInstance();
            _compressionService = compressionService ?? new CompressionService();
        }

        /// <summary>
        /// The message names a zipped sync file on the server: it is downloaded, unpacked and handed to
        /// the sync file manager. A message without a file is logged and skipped.
        /// </summary>
        public override void Handle(Message message)
        {
            if (message == null) throw new ArgumentNullException(nameof(message));
            if (string.IsNullOrWhiteSpace(message.MessageFile))
            {
                _log.Error("UpdateProfiles message does not have a file.");
                return;
            }
            // Download runs before unzip, and the path handed on is the extracted first entry, not
            // the zip, which has been deleted by then.
            var syncFile = UnzipSyncFile(DownloadSyncFile(message.MessageFile));
            _syncFileManager.HandleSyncFile(new Model.SyncFile(syncFile));
        }

        private string DownloadSyncFile(string remoteFile)
        {
            IContext context = ContextManager.CurrentContext;
            // FirmId.Value is needed for the download, so a missing id throws before any file is
            // written.
            if (context.FirmId == null)
            {
                throw new InvalidOperationException("context firm id is null");
            }

            // Only the last path segment is kept, so a remote "a/b/sync.zip" is saved as sync.zip
            // in the sync folder.
            var fileName = Path.GetFileName(remoteFile);
            if (fileName == null)
            {
                throw new InvalidOperationException("remote file name is null");
            }

            var file = Path.Combine(context.Storage.SyncFolder, fileName);
            _fileService.DownloadFile(context.FirmId.Value, remoteFile, file);
            return file;
        }

        private string UnzipSyncFile(string zipFile)
        {
            try
            {
                var extractFolder = ContextManager.CurrentContext.Storage.SyncFolder;
                // The entries are read before extraction because the first entry's name becomes
                // the result; an empty zip yields a null name, which Path.Combine rejects with an
                // exception.
                var firstEntry = _compressionService.GetEntries(zipFile).FirstOrDefault();
                _compressionService.Unzip(zipFile, extractFolder, true);
                return Path.Combine(extractFolder, firstEntry);
            }
            finally
            {
                // TryDelete runs in finally, so the downloaded zip is removed even if reading or
                // extracting it fails.
                zipFile.TryDelete();
            }
        }
    }
}
