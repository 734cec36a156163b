/*
 * Base for recurring tasks that push local files to the firm's file service. Subclasses supply the
 * service proxy through GetFileService, and callers must set the entity type first, because it
 * becomes the folder prefix of the server file name. Each upload opens the file exclusively and
 * streams it. A ProtocolViolationException switches to a plain WebClient post to the server's
 * UploadFile.aspx page. Document uploads report their outcome as DocumentBinaryUploaded messages
 * on an IPC channel. UploadDocumentByUrl also reports progress in 5 percent steps through marks it
 * shares with its WebClient event handlers.
 */
using Polly.Retry;

namespace BrataNia.Client.Sync.Helper
{
    using BrataNia.Contracts.ServiceContracts;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Net.Http;
    using BrataNia.Client.Sync.Channel;
    using BrataNia.Client.Sync.Configuration;
    using BrataNia.Client.Sync.Model;
    using BrataNia.Client.Sync.Runtime;
    using BrataNia.Contracts.DataContracts;
    using DocumentBinary = BrataNia.Client.Sync.Model.DocumentBinary;
    using IpcMessage = RenteFen.Client.IPC.Message;

    internal abstract class FileUploadTask : MutuallyExclusiveRecurringTask
    {
        private readonly string _serverUrl;
        private string _fileEntityType;
        /// <summary>
        /// Holds the file of the current UploadDocumentByUrl call for the WebClient event handlers;
        /// UploadFileCompleted sets it back to null.
        /// </summary>
        private FileInfo _uploadFile;
        /// <summary>
        /// Keys are 0, 5, ..., 100 (21 marks); a mark turns true once that percentage has been
        /// reported for the current upload.
        /// </summary>
        private readonly Dictionary<int, bool> _uploadNotificationMarks;
        private readonly IHttpClientFactory _httpClientFactory;



        /// <summary>
        /// Called anew for each upload, so a subclass may return a different proxy each time.
        /// </summary>
        protected abstract IFileService GetFileService();

        protected FileUploadTask(object syncRoot) : base(syncRoot)
        {
            _ipcChannel = IpcMessageChannel.GetInstance();
            _uploadNotificationMarks = new Dictionary<int, bool>();
            // Steps by UploadNotificationSize, so with 5 this adds the keys 0, 5, 10, ..., 100.
            for (var i = 0; i <= 100; i += UploadNotificationSize)
            {
                _uploadNotificationMarks.Add(i, false);
            }

            // Resolved once from the object builder and used only for files at or above
            // WebClientSizeLimit.
            _httpClientFactory = ObjectBuilderFactory.Instance().GetBuilder().Get<IHttpClientFactory>();
        }

        /// <summary>
        /// Returns this so the call can be chained after construction.
        /// </summary>
        public FileUploadTask SetFileEntityType(string fileEntityType)
        {
            _fileEntityType = fileEntityType;
            return this;
        }

        protected string ServerUrl
        {
            // Falls back to the file service URL of the current context's sync configuration
            // whenever _serverUrl is null.
            get { return _serverUrl ?? ContextManager.CurrentContext.SyncConfiguration.FileService.Url; }
        }

        protected void UploadFile(string file)
        {
            // Checked before any file access, so a missing entity type fails without opening the
            // file.
            if (string.IsNullOrWhiteSpace(_fileEntityType))
            {
                throw new InvalidOperationException("file entity type has not been initialized.");
            }

            var firmId = ContextManager.CurrentContext.Token.FirmId;

            Log.Info("upload " + file + " to server");
            try
            {
                // FileShare.None keeps other processes from opening the file while it streams; the
                // using block releases it before the catch runs, so the fallback can reopen it.
                using (var fileStream = File.Open(file,
                                                  FileMode.Open,
                                                  FileAccess.Read,
                                                  FileShare.None))
                {
                    var fileName = Path.GetFileName(file);
                    if (fileName == null)
                    {
                        return;
                    }

                    // The entity type becomes a folder prefix: entity precedent and file a.pdf
                    // give precedent\a.pdf on Windows.
                    var serverFileName = Path.Combine(_fileEntityType, fileName);

                    GetFileService().PutFile(new RemoteFileInfo()
                                             {
                                                 FileName = serverFileName,
                                                 FirmId = firmId,
                                                 FileStream = fileStream,
                                                 Length = fileStream.Length
                                             });
                }
            }
            catch (ProtocolViolationException)
            {
                // Only a protocol violation triggers the fallback; any other exception goes on to
                // the caller.
                Log.Error("upload file failed. fail over to alternative channel.");
                UploadFileWebClient(firmId, file);
            }
        }

        protected void UploadDocumentRegister(string file)
        {
            if (string.IsNullOrWhiteSpace(_fileEntityType))
            {
                throw new InvalidOperationException("file entity type has not been initialized.");
            }

            var firmId = ContextManager.CurrentContext.Token.FirmId;

            Log.Info("upload " + file + " to server");
            // Set to true only after the service call or the fallback returns, and reported either
            // way in the finally block.
            var sentToServer = false;

            try
            {
                using (var fileStream = File.Open(file,
                                                  FileMode.Open,
                                                  FileAccess.Read,
                                                  FileShare.None))
                {
                    var fileName = Path.GetFileName(file);
                    if (fileName == null)
                    {
                        return;
                    }

                    var serverFileName = Path.Combine(_fileEntityType, fileName);

                    GetFileService().PutDocumentRegister(new RemoteFileInfo()
                                                         {
                                                             FileName = serverFileName,
                                                             FirmId = firmId,
                                                             FileStream = fileStream,
                                                             Length = fileStream.Length
                                                         });
                    sentToServer = true;
                }
            }
            catch (ProtocolViolationException)
            {
                Log.Error("upload file failed. fail over to alternative channel.");
                UploadFileWebClient(firmId, file);
                sentToServer = true;
            }
            finally
            {
                // Runs on success, failure and early return, so a notice with sentToServer false
                // goes out before any exception continues to the caller; the length is read again
                // from disk.
                var fi = new FileInfo(file);
                _ipcChannel.Send(new IpcMessage.IpcMessage(IpcMessage.IpcMessageType.DocumentBinaryUploaded, new DocumentBinary(fi.Name, sentToServer, fi.Length)));
            }
        }

        /// <summary>
        /// Follows the same flow as UploadDocumentRegister but calls PutDocument.
        /// </summary>
        protected void UploadDocument(string file)
        {
            if (string.IsNullOrWhiteSpace(_fileEntityType))
            {
                throw new InvalidOperationException("file entity type has not been initialized.");
            }

            var firmId = ContextManager.CurrentContext.Token.FirmId;

            Log.Info("upload " + file + " to server");
            var sentToServer = false;
            try
            {
                using (var fileStream = File.Open(file,
                                                  FileMode.Open,
                                                  FileAccess.Read,
                                                  FileShare.None))
                {
                    var fileName = Path.GetFileName(file);
                    if (fileName == null)
                    {
                        return;
                    }

                    var serverFileName = Path.Combine(_fileEntityType, fileName);


                    GetFileService().PutDocument(new RemoteFileInfo()
                                                 {
                                                     FileName = serverFileName,
                                                     FirmId = firmId,
                                                     FileStream = fileStream,
                                                     Length = fileStream.Length
                                                 });

                    sentToServer = true;
                }
            }
            catch (ProtocolViolationException)
            {
                Log.Error("upload file failed. fail over to alternative channel.");
                UploadFileWebClient(firmId, file);
                sentToServer = true;
            }
            finally
            {
                var fi = new FileInfo(file);
                _ipcChannel.Send(new IpcMessage.IpcMessage(IpcMessage.IpcMessageType.DocumentBinaryUploaded, new DocumentBinary(fi.Name, sentToServer, fi.Length)));
            }
        }

        
    /// <summary>
    /// Gets a signed URL for the file name from the service, then PUTs the file to it. Files under
    /// WebClientSizeLimit go through WebClient, which raises progress and completion events; larger
    /// files go through an HttpClient from the factory.
    /// </summary>
    protected void UploadDocumentByUrl(string file)
        {
            Log.Info("upload " + file + " to server");
            
            // Without a firm id in the context, nothing is uploaded and no notice is sent.
            if (!ContextManager.CurrentContext.FirmId.HasValue)
                return;

            string url = GetFileService().GetUrlForDocumentUpload(ContextManager.CurrentContext.FirmId.Value, new FileInfo(file).Name);

            // Kept in a field so the event handlers can name the file and report its length.
            _uploadFile = new FileInfo(file);

            try
            {
                // WebClientSizeLimit is 1.9 × 1,073,741,824, about 2,040,109,466 bytes, so a 3 GB
                // file takes the HttpClient branch.
                if (_uploadFile.Length < WebClientSizeLimit)
                {
                    Log.Info($"Started to upload {file} size {_uploadFile.Length} to signed url: {url} via WebClient");
                    // The marks are reset so each 5 percent step is reported once per upload; the
                    // keys are copied first so the loop does not write to the dictionary it is
                    // enumerating.
                    var keys = _uploadNotificationMarks.Keys.ToArray();
                    foreach (var key in keys)
                    {
                        _uploadNotificationMarks[key] = false;
                    }

                    using (var client = new WebClient())
                    {
                        client.Headers["Content-Type"] = null;
                        client.UploadFileCompleted += UploadFileCompleted;
                        client.UploadProgressChanged += UploadProgressChanged;
                        // Blocks until the upload task ends; a failure is rethrown here and lands
                        // in the catch below.
                        client.UploadFileTaskAsync(new Uri(url), "PUT", file).GetAwaiter().GetResult();
                    }
                }
                else
                {
                    Log.Info($"Started to upload {file} size {_uploadFile.Length} to signed url: {url} via HttpClient");
                  
                    using (var fs = File.OpenRead(file))
                    {
                        using (var strCon = new StreamContent(fs))
                        {
                            using (var client = _httpClientFactory.CreateClient())
                            {
                               
                                // HttpClient's default timeout of 100 seconds would end a
                                // multi-gigabyte PUT early.
                                client.Timeout = TimeSpan.FromHours(1);
                                var resp = client.PutAsync(new Uri(url), strCon).GetAwaiter().GetResult();
                                // A non-success status throws, and the catch reports the upload as
                                // failed.
                                resp.EnsureSuccessStatusCode();
                            }
                        }
                    }
                    
                    Log.Info($"Uploaded {file}");
                    // Only this branch sends the success notice itself; on the WebClient branch,
                    // UploadFileCompleted sends it.
                    _ipcChannel.Send(
                        new IpcMessage.IpcMessage(IpcMessage.IpcMessageType.DocumentBinaryUploaded, new DocumentBinary(_uploadFile.Name, true, _uploadFile.Length)));
                }
            }
            catch (Exception ex)
            {
                Log.Error("Failed to upload " + file, ex);
                // Null when UploadFileCompleted has already sent the failure notice.
                if (_uploadFile != null)
                    _ipcChannel.Send(
                        new IpcMessage.IpcMessage(IpcMessage.IpcMessageType.DocumentBinaryUploaded, new DocumentBinary(_uploadFile.Name, false, _uploadFile.Length)));
                // Rethrown after the notice, so the caller still sees the failure.
                throw;
            }

        }

        private void UploadProgressChanged(object sender, UploadProgressChangedEventArgs e)
        {
            var progress = e.ProgressPercentage;
            // Reports only multiples of 5 that are not yet marked: 37 is skipped, the first 40 is
            // sent and a repeated 40 is skipped. Once _uploadFile is null, late events send
            // nothing.
            if (progress % UploadNotificationSize != 0 || _uploadNotificationMarks[e.ProgressPercentage] || _uploadFile == null) return;

            _uploadNotificationMarks[e.ProgressPercentage] = true;
            // This notice carries byte counts (total to send, sent so far) in place of a success
            // flag.
            _ipcChannel.Send(new IpcMessage.IpcMessage(IpcMessage.IpcMessageType.DocumentBinaryUploaded,
                                       new DocumentBinary(_uploadFile.Name, e.TotalBytesToSend, e.BytesSent)));
        }

        private void UploadFileCompleted(object sender, UploadFileCompletedEventArgs e)
        {
            // Clearing the field also stops any later progress notices for this file.
            var uploadFile = _uploadFile;
            _uploadFile = null;

            bool sentToServer;

            // Cancelled and failed uploads both report sentToServer false; only a completion
            // without error reports true.
            if (e.Cancelled)
            {
                Log.Error("Cancelled file upload " + uploadFile.Name);
                sentToServer = false;
            }
            else if (e.Error == null)
            {
                Log.Info("Uploaded " + uploadFile.Name);
                sentToServer = true;
            }
            else
            {
                Log.Error("Failed to upload " + uploadFile.Name, e.Error);
                sentToServer = false;
            }

            _ipcChannel.Send(new IpcMessage.IpcMessage(IpcMessage.IpcMessageType.DocumentBinaryUploaded, new DocumentBinary(uploadFile.Name, sentToServer, uploadFile.Length)));
        }

        /// <summary>
        /// Fallback channel: posts the file with WebClient.UploadFile to ServerUrl/UploadFile.aspx,
        /// with the firm id and the bare file name in the query string; any error goes on to the
        /// caller.
        /// </summary>
        private void UploadFileWebClient(Guid firmId, string file)
        {
            var fileName = Path.GetFileName(file);
            var url = string.Format("{0}/UploadFile.aspx?firm={1}&file={2}",
                                    ServerUrl,
                                    firmId,
                                    fileName);
            
            var client = new WebClient();
            client.UploadFile(url, file);
        }

        /// <summary>
        /// Also the step between the keys of _uploadNotificationMarks, so the progress check and
        /// the marks stay in line.
        /// </summary>
        private const int UploadNotificationSize = 5;
        private readonly IIpcMessageChannel _ipcChannel;
        private const long OneMegaBytes = 1024 * 1024;
        /// <summary>
        /// 1024 * 1024 * 1024 = 1,073,741,824 is computed as an int, which still fits below
        /// int.MaxValue, and is then widened to long.
        /// </summary>
        private const long OneGigabytes = 1024 * 1024 * 1024;
        private const double WebClientSizeLimit = 1.9 * OneGigabytes;
    }
}
