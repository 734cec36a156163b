/*
 * Uploads queued large files one at a time, retrying each upload under a Polly policy until it
 * succeeds or the file is given up. DoTask keeps asking the image document repository for the next
 * file until it returns null. For each file, the read-only flag is cleared, UploadDocumentByUrl is
 * called and the file is removed from the send folder. The file service proxy is created lazily
 * and rebuilt whenever it has faulted.
 */
using BrataNia.Client.Sync.Services;
using BrataNia.Common.Utils;
using BrataNia.Client.Sync.Messaging;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Utils;
using RenteFen.Client.IPC.Message;
using Polly;
using Polly.Retry;
using System;
using System.IO;
using System.ServiceModel;
using System.Threading;

namespace BrataNia.Client.Sync.Helper
{
    internal sealed class BigFileUploadTask : FileUploadTask
    {
        private readonly IImageDocumentFileRepository _repository;
        private static readonly object bigFileUploadLock = new object();
        private IFileService _fileService;

        /// <summary>
        /// Passing nulls makes the other constructor use a default repository and a proxy from
        /// GetFileService.
        /// </summary>
        public BigFileUploadTask() : this(null, null) { }

        public BigFileUploadTask(IImageDocumentFileRepository repository, IFileService fileService) : base(bigFileUploadLock)
        {
            _repository = repository ?? new ImageDocumentFileRepository();
            _fileService = fileService ?? GetFileService();
        }

        protected override void DoTask(object state)
        {
            var file = _repository.GetNextBigFile();
            while (file != null)
            {
                Log.Info("attempt to upload file " + file);
                try
                {
                    UploadWithRetry(file);
                }
                catch (OperationCanceledException)
                {
                    // Cancellation only comes after the third general failure on a file, which has
                    // already moved that file to the poison folder; the loop then stops without
                    // touching the remaining files.
                    Log.Error("attempt to upload file " + file + " failed");
                    break;
                }

                file = _repository.GetNextBigFile();
            }
        }

        private void UploadWithRetry(string file)
        {
            var retryCount = 0;

            var fileInfo = new FileInfo(file);
            // if file is set to readonly, change it to read & write
            if (fileInfo.IsReadOnly)
            {
                Log.Info(string.Format("{0} is readonly.", file));
                fileInfo.IsReadOnly = false;
            }

            // The retry count has no practical limit, and the delay doubles from one second:
            // attempt 1 waits 1s, attempt 6 waits 32s, and attempt 7 onward waits 60s.
            var retryPolicy = Policy
                .Handle<EndpointNotFoundException>().Or<ServerTooBusyException>().Or<IOException>().Or<Exception>()
                .WaitAndRetry(int.MaxValue, attempt => TimeSpan.FromSeconds(attempt < 7 ? Math.Pow(2, attempt - 1) : 60)
                , (exception, delay, attempt, ctx) =>
                {
                    // Endpoint-not-found, server-busy and IO errors are only logged and retried;
                    // only other exceptions count toward retryCount.
                    if (exception is EndpointNotFoundException)
                    {
                        Log.Error(string.Format("server is unavailable, retry in {0}s", delay.TotalSeconds));
                    }
                    else if (exception is ServerTooBusyException)
                    {
                        Log.Error(string.Format("server too busy, retry in {0}s", delay.TotalSeconds));
                    }
                    else if(exception is IOException)
                    {
                        Log.Error(exception);
                    }
                    else
                    {
                        Log.Error(string.Format("Attempt {0} failed ({1} remaining), retry in {2}s",
                            attempt, 3 - attempt + 1, delay.TotalSeconds), exception);
                        // On the third general failure for this file, the file goes to the poison
                        // folder and the token is cancelled, so Polly stops retrying with an
                        // OperationCanceledException that DoTask catches.
                        if (++retryCount >= 3)
                        {
                            _repository.MoveToPoisonFolder(file);
                            ((CancellationTokenSource)ctx["CancellationTokenSource"]).Cancel();
                        }
                    }
                });

            var context = new Context("RetryContext");
            var cancellationTokenSource = new CancellationTokenSource();
            context.Add("CancellationTokenSource", cancellationTokenSource);

            retryPolicy.Execute((ctx, ct) =>
            {
                UploadDocumentByUrl(file);
                // The file is removed only after the upload returns. If removal throws, the whole
                // delegate is retried, upload included.
                _repository.RemoveFromSendFolder(file);
            }, context, cancellationTokenSource.Token);
        }

        /// <summary>
        /// Returns the cached proxy, creating one if none exists and replacing it if its WCF state
        /// is Faulted.
        /// </summary>
        protected override IFileService GetFileService()
        {
            if (_fileService == null)
            {
                _fileService = new ProxyFactory().CreateFileServiceProxy();
                return _fileService;
            }

            var status = ((ICommunicationObject)_fileService).State;
            if (status == CommunicationState.Faulted)
            {
                _fileService = new ProxyFactory().CreateFileServiceProxy();
            }

            return _fileService;
        }
    }
}
