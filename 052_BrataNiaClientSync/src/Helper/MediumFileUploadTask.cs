/*
 * Uploads the files that a repository hands out through GetNextMediumFile, one at a time, using
 * the inherited UploadDocument, which also sends an IPC notice of each outcome. DoTask drains the
 * queue. UploadWithRetry runs each upload and the file's removal from the send folder under a
 * Polly policy. Unreachable-server, busy-server and I/O errors retry indefinitely, while any other
 * error is counted. The third counted error moves the file to the poison folder and cancels, which
 * ends the current run through OperationCanceledException. SetFileEntityType must be called before
 * a run.
 */
using System;
using BrataNia.Contracts.ServiceContracts;

namespace BrataNia.Client.Sync.Helper
{
    using BrataNia.Contracts.DataContracts;
    using System.IO;
    using System.ServiceModel;
    using System.Threading;
    using BrataNia.Client.Sync.Repositories;
    using BrataNia.Client.Sync.Runtime;
    using Polly;

    internal class MediumFileUploadTask : FileUploadTask
    {
        /// <summary>
        /// Static, so all instances pass one shared object to the base class.
        /// </summary>
        private static readonly object mediumFileUploadLock = new object();
        private readonly IImageDocumentFileRepository _repository;
        private IFileService _fileService;

        public MediumFileUploadTask():this(null, null)
        {
        }

        public MediumFileUploadTask(IImageDocumentFileRepository repository, IFileService fileService)
            : base(mediumFileUploadLock)
        {
            // A null repository falls back to the default ImageDocumentFileRepository.
            _repository = repository ?? new ImageDocumentFileRepository();
            // May be null; GetFileService then creates a proxy on first use.
            _fileService = fileService;
        }

        protected override void DoTask(object state)
        {
            // Each file is fetched only after the previous one has been uploaded or poisoned.
            var file = _repository.GetNextMediumFile();

            // loop through send folder
            while (file != null)
            {
                Log.Info("attempt to upload file " + file);

                try
                {
                    UploadWithRetry(file);
                }
                catch (OperationCanceledException)
                {
                    Log.Error("attempt to upload file " + file + " failed");
                    // Leaves the loop, so the remaining files wait for a later run.
                    break;
                }
                
                file = _repository.GetNextMediumFile();
            }
        }

        private void UploadWithRetry(string file)
        {
            int retryCount = 0;

            var fileInfo = new FileInfo(file);
            // The read-only attribute is cleared once, before any attempt is made.
            if (fileInfo.IsReadOnly)
            {
                Log.Info(string.Format("{0} is readonly.", file));
                fileInfo.IsReadOnly = false;
            }

            var retryPolicy = Policy
                                .Handle<EndpointNotFoundException>()
                                .Or<ServerTooBusyException>()
                                .Or<IOException>()
                                .Or<Exception>()
                                .WaitAndRetry(int.MaxValue, 
                                              attempt => TimeSpan.FromSeconds(attempt < 7 ? Math.Pow(2, attempt - 1) : 60), 
                                              (exception, delay, attempt, ctx) =>
                                              {
                                                  // These three exception kinds return before the
                                                  // counter is raised, so a long outage or a file
                                                  // locked by another process keeps retrying without
                                                  // poisoning the file.
                                                  if (exception is EndpointNotFoundException)
                                                  {
                                                      Log.Error(
                                                          string.Format("server is unavailable, retry in {0}s",
                                                                        delay.TotalSeconds));
                                                      return;
                                                  }

                                                  if (exception is ServerTooBusyException)
                                                  {
                                                      Log.Error(
                                                          string.Format("server too busy, retry in {0}s",
                                                                        delay.TotalSeconds));
                                                      return;
                                                  }

                                                  if (exception is IOException)
                                                  {
                                                      Log.Error(exception);
                                                      return;
                                                  }

                                                  // The logged remaining count is 3 - attempt + 1, for
                                                  // example 2 on attempt 2, and does not follow
                                                  // retryCount.
                                                  Log.Error(
                                                      string.Format("Attempt {0} failed ({1} remaining), retry in {2}s",
                                                                    attempt, 3 - attempt + 1,
                                                                    delay.TotalSeconds), exception);

                                                  // The third counted failure moves the file to the
                                                  // poison folder and cancels the token, so the wait
                                                  // before the next attempt throws
                                                  // OperationCanceledException to DoTask.
                                                  if (++retryCount >= 3)
                                                  {
                                                      _repository.MoveToPoisonFolder(file);
                                                      (ctx["CancellationTokenSource"] as CancellationTokenSource).Cancel();
                                                  }
                                              });

            // The context hands the token source to onRetry, because the policy is built before
            // the source exists.
            var retryContext = new Context("RetryContext");

            var cancellationTokenSource = new CancellationTokenSource();
            retryContext.Add("CancellationTokenSource", cancellationTokenSource);

            // The file is removed from the send folder only after UploadDocument returns; if the
            // removal throws, the next attempt uploads the file again.
            retryPolicy.Execute((ctx, ct) =>
                                {
                                    UploadDocument(file);
                                    _repository.RemoveFromSendFolder(file);
                                }, retryContext, cancellationTokenSource.Token);
        }

        protected override IFileService GetFileService()
        {
            if (_fileService == null)
            {
                _fileService = new ProxyFactory().CreateFileServiceProxy();
                return _fileService;
            }

            // An injected service must implement ICommunicationObject for this cast to succeed. A
            // faulted channel cannot be reused, so it is replaced.
            if (((ICommunicationObject) _fileService).State == CommunicationState.Faulted)
                _fileService = new ProxyFactory().CreateFileServiceProxy();

            return _fileService;
        }
    }
}
