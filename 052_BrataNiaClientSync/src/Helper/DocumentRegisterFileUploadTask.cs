/*
 * Uploads the document register files that a repository queues in a send folder, one at a time,
 * through the file service. DoTask takes files until the repository returns null. UploadWithRetry
 * wraps each upload and the file's removal from the send folder in a Polly policy that retries up
 * to int.MaxValue times on any exception. After three failures that are not unreachable-server,
 * busy-server or I/O errors, it moves the file to a poison folder and cancels. That cancellation
 * surfaces as OperationCanceledException and ends the current run. SetFileEntityType must be
 * called before a run, because the inherited UploadDocumentRegister checks the entity type on
 * every attempt.
 */
namespace BrataNia.Client.Sync.Helper
{
    using BrataNia.Contracts.DataContracts;
    using BrataNia.Contracts.ServiceContracts;
    using System;
    using System.IO;
    using System.ServiceModel;
    using System.Threading;
    using BrataNia.Client.Sync.Repositories;
    using BrataNia.Client.Sync.Runtime;
    using Polly;

    internal class DocumentRegisterFileUploadTask : FileUploadTask
    {
        /// <summary>
        /// Static, so every instance hands the same object to the base class.
        /// </summary>
        private static readonly object documentRegisterFileSyncRoot = new object();

        /// <summary>
        /// Created lazily by GetFileService and replaced when its channel faults.
        /// </summary>
        private IFileService _fileService;
        private readonly IDocumentRegisterFileRepository _repo;

        public DocumentRegisterFileUploadTask():this(null)
        {
        }

        public DocumentRegisterFileUploadTask(IDocumentRegisterFileRepository repo)
            : base(documentRegisterFileSyncRoot)
        {
            // A null repository, as passed by the parameterless constructor, falls back to the
            // default DocumentRegisterFileRepository.
            _repo = repo ?? new DocumentRegisterFileRepository();
        }

        protected override void DoTask(object state)
        {
            var file = _repo.GetNextFile();
            // Each pass asks the repository again for the next file; a null answer ends the run.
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
                    // This stops the whole loop and not just this file, so after a poisoned file
                    // the rest stay queued for a later run.
                    break;
                }
                
                file = _repo.GetNextFile();
            }
        }

        private void UploadWithRetry(string file)
        {
            var fileInfo = new FileInfo(file);
            // The read-only attribute is cleared once, before the first attempt, and not again
            // between retries.
            if (fileInfo.IsReadOnly)
            {
                Log.Info(string.Format("{0} is readonly.", file));
                fileInfo.IsReadOnly = false;
            }

            var retryCount = 0;

            // Or<Exception>() makes every exception retryable, so the named types above matter
            // only for the logging in onRetry.
            var retryPolicy = Policy
                                .Handle<EndpointNotFoundException>()
                                .Or<ServerTooBusyException>()
                                .Or<IOException>()
                                .Or<Exception>()
                                .WaitAndRetry(int.MaxValue,
                                              attempt => TimeSpan.FromSeconds(attempt < 7 ? Math.Pow(2, attempt - 1) : 60),
                                              (exception, delay, attempt, ctx) =>
                                              {
                                                  // Unreachable-server, busy-server and I/O failures
                                                  // return before retryCount is touched, so they retry
                                                  // indefinitely and never poison the file.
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

                                                  // The remaining figure is worked out from attempt
                                                  // and not from retryCount: attempt 1 logs 3 and
                                                  // attempt 2 logs 2.
                                                  Log.Error(
                                                      string.Format("Attempt {0} failed ({1} remaining), retry in {2}s",
                                                                    attempt, 3 - attempt + 1,
                                                                    delay.TotalSeconds), exception);
                                               
                                                  // Only other exceptions count here. On the third,
                                                  // the file goes to the poison folder and the token
                                                  // is cancelled, so the wait before the next attempt
                                                  // throws OperationCanceledException.
                                                  if (++retryCount >= 3)
                                                  {
                                                      _repo.MoveToPoisonFolder(file);
                                                      (ctx["CancellationTokenSource"] as CancellationTokenSource).Cancel();
                                                  }
                                              });

            // The context carries the token source into onRetry, because the policy is built
            // before the source exists.
            var retryContext = new Context("RetryContext");

            var cancellationTokenSource = new CancellationTokenSource();
            retryContext.Add("CancellationTokenSource", cancellationTokenSource);

            // The file leaves the send folder only after its upload returns; if the removal
            // throws, the next attempt uploads the file again.
            retryPolicy.Execute((ctx, ct) =>
                                {
                                    UploadDocumentRegister(file);
                                    _repo.RemoveFromSendFolder(file);
                                }, retryContext, cancellationTokenSource.Token);
        }

        protected override IFileService GetFileService()
        {
            // The first call builds the proxy.
            if (_fileService == null)
            {
                _fileService = new ProxyFactory().CreateFileServiceProxy();
                return _fileService;
            }

            // A faulted WCF channel cannot be reused, so a new proxy replaces it; in any other
            // state the current proxy is kept.
            if (((ICommunicationObject) _fileService).State == CommunicationState.Faulted)
                _fileService = new ProxyFactory().CreateFileServiceProxy();

            return _fileService;
        }
    }
}
