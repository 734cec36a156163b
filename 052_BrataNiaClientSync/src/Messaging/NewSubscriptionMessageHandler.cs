/*
 * Handles a NewSubscription message: the zipped sync file it names is downloaded into the
 * context's sync folder and unpacked there, the zip is deleted, and the first archive entry,
 * wrapped in a SyncFile, is passed to the sync file manager. Each service comes from the
 * constructor or falls back to a default implementation; the sync file manager default is obtained
 * through SyncFileManager.GetInstance.
 */
using System;
using System.IO;
using System.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Messaging
{
    public class NewSubscriptionMessageHandler : AbstractMessageHandler
    {
        private readonly ISyncQueryService _queryService;
        private readonly ISyncFileManager _syncFileManager;
        private readonly ISyncFileService _fileService;
        private readonly ICompressionService _compressionService;

        public NewSubscriptionMessageHandler() : this(null, null, null, null) { }

        readonly ILog _log = log4net.LogManager.GetLogger("NewSubscriptionMessageHandler");

        public NewSubscriptionMessageHandler(ISyncQueryService queryService, ISyncFileService fileService, ISyncFileManager syncFileManager, ICompressionService compressionService)
            : base(MessageType.NewSubscription)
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
                _log.Error("NewSubscription message does not have a file.");
                return;
            }
            // Download, unzip and hand-off run in that order; an exception in either of the first
            // two stops the handler before the sync file manager is called.
            var syncFile = UnzipSyncFile(DownloadSyncFile(message.MessageFile));
            _syncFileManager.HandleSyncFile(new SyncFile(syncFile));
        }

        #region private methods
        private string DownloadSyncFile(string remoteFile)
        {
            var context = ContextManager.CurrentContext;
            // The download is requested per firm, so a context without a firm id cannot proceed.
            if (!context.FirmId.HasValue)
                throw new InvalidOperationException("context firm id is null");

            // Only the file name part of the remote path is kept. For a remote path such as
            // subscriptions/abc.zip, the local target is abc.zip directly inside the sync folder.
            var name = Path.GetFileName(remoteFile);
            if (name == null)
                throw new InvalidOperationException("remote file name is null");

            var path = Path.Combine(context.Storage.SyncFolder, name);

            _fileService.DownloadFile(context.FirmId.Value, remoteFile, path);
            return path;
        }

        private string UnzipSyncFile(string zipFile)
        {
            try
            {
                string folder = ContextManager.CurrentContext.Storage.SyncFolder;
                // The first entry name is read before unpacking. For an empty archive it is null,
                // and Path.Combine then throws ArgumentNullException.
                var filename = _compressionService.GetEntries(zipFile).FirstOrDefault();
                _compressionService.Unzip(zipFile, folder, true);
                return Path.Combine(folder, filename);
            }
            finally
            {
                // The zip is deleted whether unpacking succeeded or failed, so a retry has to
                // download it again.
                FileHelper.TryDelete(zipFile);
            }
        }

        #endregion
    }
}
