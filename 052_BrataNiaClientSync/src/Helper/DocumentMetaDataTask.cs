/*
 * Sends the document metadata files queued in the MetaData subfolder of both send folders over the
 * IPC channel, oldest first, marking each record as uploaded. Each file is read as JSON into a
 * DocumentRecord and sent through Retry with a 500 ms interval. The file is then deleted whether
 * or not sending succeeded. Files that cannot be deleted go on a skip list held by this instance,
 * so later scans pass over them.
 */
using Retry = RenteFen.Client.Common.Utils.Retry;
using Newtonsoft.Json;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common.Utils;
using RenteFen.Client.IPC.Message;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace BrataNia.Client.Sync.Helper
{
    internal class DocumentMetaDataTask : MutuallyExclusiveRecurringTask
    {
        private readonly IFileManager _fileManager;
        private readonly IIpcMessageChannel _ipcChannel;
        private static readonly object DocumentMetaDataLock = new object();
        private readonly List<string> _skipList;

        public DocumentMetaDataTask()
            : this(null, null)
        { }

        public DocumentMetaDataTask(IFileManager fileManager, IIpcMessageChannel ipcChannel)
            : base(DocumentMetaDataLock)
        {
            _fileManager = fileManager ?? new FileManager();
            _ipcChannel = ipcChannel ?? IpcMessageChannel.GetInstance();
            _skipList = new List<string>();
        }

        protected override void DoTask(object state)
        {
            var file = GetNextDocumentMetaData();
            // Ends when no file is left that is off the skip list and can be locked; each handled
            // file is either deleted or skip-listed, so it is not picked again.
            while (file != null)
            {
                Log.Info("attempt to send document meta data " + file);
                SendDocumentMetaDataWithRetry(file);
                file = GetNextDocumentMetaData();
            }
        }

        private void SendDocumentMetaDataWithRetry(string file)
        {
            try
            {
                new Retry(3, TimeSpan.FromMilliseconds(500)).Do<Exception>(() =>
                {
                    var document = JsonConvert.DeserializeObject<DocumentRecord>(File.ReadAllText(file));
                    document.SetUploadStatus(true);
                    _ipcChannel.Send(new IpcMessage(IpcMessageType.DocumentUploaded, document));
                });
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            finally
            {
                // Because deletion sits in finally, a file whose sending failed is dropped, not
                // kept for another try.
                RemoveFromSendFolder(file);
            }
        }

        private string GetNextDocumentMetaData()
        {
            var metadataFiles = new List<FileInfo>();
            new[] {ImageDocumentFileRepository.SendFolder, DocumentRegisterFileRepository.SendFolder}.ToList().ForEach(
                folder =>
                {
                    var metadataFolder = Path.Combine(folder, "MetaData");
                    if (Directory.Exists(metadataFolder)) metadataFiles.AddRange(new DirectoryInfo(metadataFolder).GetFiles());
                });

            // Files are tried from the oldest creation time. A file is made writable and returned
            // only if it can be locked; otherwise, or on an IOException, the next file is tried.
            foreach (var file in metadataFiles.Where(f=>!_skipList.Contains(f.FullName)).OrderBy(f => f.CreationTime).ToList())
            {
                try
                {
                    _fileManager.EnsureNotReadOnly(file.FullName);
                    if (_fileManager.CanLockFile(file.FullName)) return file.FullName;
                }
                catch (IOException ex)
                {
                    Log.Info(ex);
                }
            }
            return null;
        }

        private void RemoveFromSendFolder(string file)
        {
            try
            {
                _fileManager.Delete(file);
            }
            catch (Exception ex)
            {
                // Skip-listing here stops GetNextDocumentMetaData from returning this undeletable
                // file again, which would otherwise loop DoTask forever.
                _skipList.Add(file);
                Log.Error(ex);
            }
        }
    }
}
