/*
 * Watches the document register and image document send folders, creating them if needed. Whenever
 * a file is created or deleted in either folder, it sends an IPC message with the total number of
 * files now in both. Errors while counting or sending are logged and not rethrown. Dispose stops
 * both watchers, and any later Dispose call does nothing.
 */
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Repositories;
using RenteFen.Client.IPC.Message;
using log4net;
using System;
using System.IO;
using System.Linq;

namespace BrataNia.Client.Sync.Helper
{
    internal class DocumentFolderManager : IDisposable
    {
        private bool _disposed;
        private readonly IIpcMessageChannel _ipcChannel;
        private readonly ILog _log;
        private readonly FileSystemWatcher _documentRegister;
        private readonly FileSystemWatcher _imageDocument;

        public DocumentFolderManager()
        {
            _ipcChannel = IpcMessageChannel.GetInstance();
            _log = LogManager.GetLogger("DocumentFolderManager");
            _documentRegister = CreateFileSystemWatcher(DocumentRegisterFileRepository.SendFolder);
            _imageDocument = CreateFileSystemWatcher(ImageDocumentFileRepository.SendFolder);
        }

        private FileSystemWatcher CreateFileSystemWatcher(string path)
        {
            // CreateDirectory does nothing if the folder already exists, and the FileSystemWatcher
            // constructor requires an existing path.
            Directory.CreateDirectory(path);
            var fileSystemWatcher = new FileSystemWatcher(path);
            fileSystemWatcher.Created += SendPendingDocuments;
            fileSystemWatcher.Deleted += SendPendingDocuments;
            fileSystemWatcher.EnableRaisingEvents = true;
            return fileSystemWatcher;
        }

        private void SendPendingDocuments(object source, FileSystemEventArgs e)
        {
            try
            {
                // Counts only top-level files in each existing folder, so 2 in the image folder
                // and 3 in the register folder report 5; subfolders such as MetaData are not
                // searched.
                var files = from folderPath in new[] { ImageDocumentFileRepository.SendFolder, DocumentRegisterFileRepository.SendFolder }
                    where Directory.Exists(folderPath) select new DirectoryInfo(folderPath).GetFiles() into info from fileInfo in info select fileInfo;

                _ipcChannel.Send(new IpcMessage(IpcMessageType.PendingDocumentCount, new PendingDocumentsMessage { PendingCount = files.Count() }));
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;

            _documentRegister.Dispose();
            _imageDocument.Dispose();
        }
    }
}
