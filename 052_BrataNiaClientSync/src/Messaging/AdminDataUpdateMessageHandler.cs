/*
 * Handles admin data updates by downloading the zip named in the message, extracting it into the
 * current context's sync folder and passing the extracted file to the sync file manager. Handle
 * runs three steps in a fixed order: download to a fixed local name, unzip, then process. Each
 * step feeds its output path to the next. Null constructor arguments fall back to default service
 * instances and the shared sync file manager.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Handler;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;

namespace BrataNia.Client.Sync.Messaging
{
    class AdminDataUpdateMessageHandler : IMessageHandler
    {
        private readonly ISyncFileService _fileService;
        private readonly ISyncFileManager _syncFileManager;
        private readonly ICompressionService _compressionService;

        /// <summary>
        /// Every download is written to this same file name in the sync folder, so each update
        /// overwrites the previous zip.
        /// </summary>
        private const string LocalFileName = "admin.zip";

        public AdminDataUpdateMessageHandler()
            : this(null, null, null)
        {
        }

        public AdminDataUpdateMessageHandler(ISyncFileService fileService, ICompressionService compressionService, ISyncFileManager syncFileManager)
        {
            _fileService = fileService ?? new SyncFileService();
            _compressionService = compressionService ?? new CompressionService();
            _syncFileManager = syncFileManager ?? SyncFileManager.GetInstance();
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.AdminDataUpdate;
        }

        public void Handle(Message message)
        {
            // Called before MessageFile is read as the download URL.
            SyncMessageHelper.EnsureSyncFileMessage(message);

            string syncFile = DownloadSyncFile(message.MessageFile);

            string destFile = UnzipSyncFile(syncFile);

            ProcessSyncFile(destFile);
        }

        private void ProcessSyncFile(string file)
        {
            ISyncTypeParser parser = null;
            var syncData = new SyncFile(file, parser, true);
            _syncFileManager.HandleSyncFile(syncData);
        }

        private string UnzipSyncFile(string zipFile)
        {
            string destFolder = ContextManager.CurrentContext.Storage.SyncFolder;
            // Only the first archive entry is taken as the sync file, and the entry list is read
            // before unzipping. For an archive holding data.xml then extra.xml, the returned path
            // is the sync folder plus data.xml. An empty archive gives null here, and Path.Combine
            // then throws.
            var fileName = _compressionService.GetEntries(zipFile).FirstOrDefault();
            _compressionService.Unzip(zipFile, destFolder, true);
            return Path.Combine(destFolder, fileName);
        }

        private string DownloadSyncFile(string remoteFileUrl)
        {
            var context = Configuration.ContextManager.CurrentContext;
            // A context without a firm id raises InvalidOperationException before any network
            // access.
            if (!context.FirmId.HasValue)
            { 
                throw new System.InvalidOperationException("context firm id is null");
            }            
            var localFile = Path.Combine(context.Storage.SyncFolder, LocalFileName);

            var webClient = new WebClient();
            // Downloads straight from the URL in the message with a WebClient, not through the
            // sync file service.
            webClient.DownloadFile(remoteFileUrl, localFile);
            return localFile;
        }
    }
}
