/*
 * Uploads queued small files one after another. DoTask asks the repository for the next file until
 * it returns null. UploadWithRetry wraps the upload and the removal from the send folder in a
 * Polly retry policy. Endpoint, busy and IO errors are retried without limit, while any other
 * error counts toward a limit of three. The third counted failure moves the file to the poison
 * folder and cancels the policy, which ends the whole DoTask loop. GetFileService supplies the
 * file service proxy and recreates it after a fault.
 */
using System;
using System.IO;
using System.ServiceModel;
using System.Threading;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.ServiceContracts;
using Polly;

namespace BrataNia.Client.Sync.Helper
{
    class SmallFileUploadTask : FileUploadTask
    {
        private readonly IImageDocumentFileRepository _repository;
        /// <summary>
        /// Static, so every instance passes the same lock object to the base class.
        /// </summary>
        private static readonly object smallFileUploadLock = new object();
        private IFileService _fileService;

        public SmallFileUploadTask() : this(null, null)
        {
        }

        public SmallFileUploadTask(IImageDocumentFileRepository repository, IFileService fileService) : base(smallFileUploadLock)
        {
            _repository = repository ?? new ImageDocumentFileRepository();
            _fileService = fileService;
        }

        protected override void DoTask(object state)
        {
            string file = _repository.GetNextSmallFile();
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
                    // Cancellation comes only from the third counted failure; the loop then stops
                    // instead of moving on to the next file.
                    break;
                }
                file = _repository.GetNextSmallFile();
            }
        }

        private void UploadWithRetry(string file)
        {
            // Counts only failures that are not endpoint, busy or IO errors. It is local, so each
            // file starts again from zero.
            int retryCount = 0;
            var fileInfo = new FileInfo(file);
            if (fileInfo.IsReadOnly)
            {
                Log.Info($"{file} is readonly.");
                fileInfo.IsReadOnly = false;
            }
            // The delay before retry n is 2^(n-1) seconds while n is below 7, giving 1, 2, 4, 8,
            // 16 and 32. From the seventh retry on, it stays at 60 seconds.
            Func<int, TimeSpan> sleepDurationProvider =
                attempt =>
                {
                    //Exponential wait, up to 60 seconds
                    int wait = attempt < 7 ? (int)Math.Pow(2, attempt - 1) : 60;
                    return TimeSpan.FromSeconds(wait);
                };
            // Every exception type is handled and the retry count is int.MaxValue, so apart from
            // success, the only way out is the cancellation triggered in the onRetry callback
            // below.
            var retryPolicy = Policy
                .Handle<EndpointNotFoundException>()
                .Or<ServerTooBusyException>()
                .Or<IOException>()
                .Or<Exception>() //to ensure infinite retry
                .WaitAndRetry(
                    int.MaxValue,
                    sleepDurationProvider,
                    (exception, delay, attempt, ctx) =>
                    {
                        // Endpoint, busy and IO failures return before the counter is touched, so
                        // they retry indefinitely with the capped delay.
                        if (exception is EndpointNotFoundException)
                        {
                            Log.Error($"server is unavailable, retry in {delay.TotalSeconds}s");
                            return;
                        }

                        if (exception is ServerTooBusyException)
                        {
                            Log.Error($"server too busy, retry in {delay.TotalSeconds}s");
                            return;
                        }
                        if (exception is IOException)
                        {
                            Log.Error(exception);
                            return;
                        }

                        Log.Error(
                            $"Attempt {attempt} failed ({3 - attempt + 1} remaining), retry in {delay.TotalSeconds}s",
                            exception);
                        // The third counted failure moves the file to the poison folder and
                        // cancels the token, so Polly throws OperationCanceledException instead of
                        // retrying.
                        if (++retryCount >= 3)
                        {
                            _repository.MoveToPoisonFolder(file);
                            ((CancellationTokenSource)ctx["CancellationTokenSource"]).Cancel();
                        }
                    });
            var context = new Context("RetryContext");
            var cts = new CancellationTokenSource();
            context.Add("CancellationTokenSource", cts);
            // Both the upload and the removal run inside the policy, so an exception from either
            // one retries the upload as well.
            retryPolicy.Execute((ctx, ct) =>
                {
                    UploadDocument(file);
                    _repository.RemoveFromSendFolder(file);
                }, context, cts.Token);
        }

        protected override IFileService GetFileService()
        {
            // Created lazily on first use; later calls recreate the proxy only when its channel is
            // in the Faulted state.
            if (_fileService == null)
            {
                _fileService = new ProxyFactory().CreateFileServiceProxy();
                return _fileService;
            }
            if (((ICommunicationObject)_fileService).State == CommunicationState.Faulted) _fileService = new ProxyFactory().CreateFileServiceProxy();
            return _fileService;
        }
    }
}
