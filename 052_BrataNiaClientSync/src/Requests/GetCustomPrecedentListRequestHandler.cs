/*
 * Requests a custom-precedent list from the query service and waits for the server to finish
 * preparing it. It then downloads and unpacks the resulting archive into the sync folder and
 * rebuilds the local custom-precedent list from the extracted XML. HandleRequest runs the steps in
 * order: it starts the asynchronous server job and pauses, then GetResponseFile polls for
 * completion and passes the returned remote path to DownloadRemoteFile, whose local XML path goes
 * to ProcessCustomPrecedentsFile. The rebuild is wrapped in start and finish full-update events.
 * Any dependency left null in the constructor is replaced by a default implementation, so the
 * parameterless constructor runs against the real services and file repositories.
 */
using System;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using log4net;
using Newtonsoft.Json;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetCustomPrecedentListRequestHandler : RequestHandler
    {
        private static readonly ILog _log = LogManager.GetLogger("GetCustomPrecedentListRequestHandler");
        
        private readonly ISyncFileService _syncFileService;
        private readonly ICompressionService _compressionService;
        private readonly ICustomPrecedentRepository _repository;
        private readonly string _syncFolder;
        private readonly IQueryService _queryService;

        /// <summary>
        /// Passing null for every dependency makes the main constructor fall back to its default
        /// implementation for each one.
        /// </summary>
        public GetCustomPrecedentListRequestHandler() : this(null, null, null, null, null, null)
        {
        }

        public GetCustomPrecedentListRequestHandler(
            IQueryService queryService,
            ISyncFileService syncFileService,
            ICustomPrecedentRepository repository,
            ICompressionService compressionService, 
            string syncFolder,
            IResponseManager responseManager)
        {

            _syncFileService = syncFileService ?? new SyncFileService();
            _queryService = queryService ?? new ProxyFactory().CreateQueryServiceProxy();
            _compressionService = compressionService ?? new CompressionService();
            _repository = repository ?? new FileCustomPrecedentRepository();
            ResponseManager = responseManager ?? new FileResponseManager();
            // The sync folder is resolved once here from the current context, so a context change
            // after construction does not move where files are written.
            _syncFolder = syncFolder ?? ContextManager.CurrentContext.Storage.SyncFolder;

        }

        public override bool CanHandle(Request request)
        {
            // Matching is by the header action, so any Request subclass carrying this action is
            // accepted.
            return request.Header.Action == RequestAction.GetCustomPrecedentList;
        }

        protected override IResponseManager ResponseManager { get; }

        protected override void HandleRequest(Request request)
        {
            var token = ContextManager.CurrentContext.Token;
            var requestId = request.Header.RequestId;

            // This only starts the server-side job; the result is fetched later by polling with
            // the same request id, so that id must reach GetResponseFile unchanged.
            _queryService.GetCustomPrecedentListAsync(token, requestId);

            // A fixed 10-second pause before the first status poll; the five-minute limit in
            // GetResponseFile starts counting only after this pause.
            Thread.Sleep(10 * 1000);

            var localXmlFile = GetResponseFile(token, requestId);

            // If processing throws, the cleanup delete below is skipped and the extracted XML
            // stays in the sync folder.
            ProcessCustomPrecedentsFile(localXmlFile);

            // cleanup temp files
            FileHelper.TryDeleteOnce(localXmlFile);
        }

        /// <summary>
        /// Returns the local path of the extracted XML once the server stops reporting Waiting;
        /// throws TimeoutException after five minutes of Waiting and a plain Exception on Error
        /// status.
        /// </summary>
        private string GetResponseFile(AccessToken token, Guid requestId)
        {
            var maxWaitTime = TimeSpan.FromMinutes(5);
            var startTime = DateTime.Now;

            var response = _queryService.GetResonseOfAsyncRequest(token, requestId);

            while (response.ProcessStatus == ResonseOfAsyncRequestProcessStatus.Waiting)
            {
                // Elapsed time is checked before each sleep; with 2-second sleeps the loop
                // re-polls roughly 150 times before the elapsed time passes 300 seconds and the
                // timeout is thrown.
                if (TimeSpan.FromTicks(DateTime.Now.Ticks - startTime.Ticks) > maxWaitTime)
                {
                    throw new TimeoutException($"Request GetCustomPrecedentList timed out. [RID:{requestId}]");
                }
                Thread.Sleep(2 * 1000);
                response = _queryService.GetResonseOfAsyncRequest(token, requestId);
            }

            // Any status other than Waiting or Error falls through and is treated as success.
            if (response.ProcessStatus == ResonseOfAsyncRequestProcessStatus.Error)
            {
                throw new Exception("Error encountered while requesting CustomPrecedentList xml");
            }

            // On success the JsonResult field carries the remote path of the zipped result file,
            // which is passed to the download step as is.
            var remoteXmlFile = response.JsonResult;
            _log.Info("response.JsonResult : " + remoteXmlFile);
            return DownloadRemoteFile(token, remoteXmlFile);
        }

        /// <summary>
        /// Path.GetFileName returns null only for a null input, so this guard catches a response
        /// that carries no result path at all.
        /// </summary>
        private string DownloadRemoteFile(AccessToken token, string remoteFile)
        {
            var localName = System.IO.Path.GetFileName(remoteFile);

            if (localName == null)
            {
                throw new InvalidOperationException($"Response does not contain valid filename {remoteFile}");
            }

            // The archive keeps its remote file name inside the sync folder.
            var localZipFile = System.IO.Path.Combine(_syncFolder, localName);

            _syncFileService.DownloadFile(token.FirmId, remoteFile, localZipFile);

            // Only the first archive entry is used as the XML file, and its name is read before
            // unzipping; an empty archive makes First throw InvalidOperationException.
            var xmlFile = _compressionService.GetEntries(localZipFile).First();
            _compressionService.Unzip(localZipFile, _syncFolder, true);
            // The zip is removed right after extraction, so only the XML remains for the caller to
            // delete.
            var localXmlFile = System.IO.Path.Combine(_syncFolder, xmlFile);

            // cleanup temp files
            FileHelper.TryDeleteOnce(localZipFile);

            return localXmlFile;
        }

        /// <summary>
        /// Streams each CustomPrecedent element from the file instead of loading it whole. Each
        /// element is converted to a list entry and collected under a new CustomPrecedents root,
        /// and the list is then saved through the repository in one call.
        /// </summary>
        private void ProcessCustomPrecedentsFile(string localXmlFile)
        {
            try
            {
                // The finish event in the finally block is raised even when reading or saving
                // fails, so the start event is always followed by a finish.
                DomainEvents.RaiseEvent(new StartFullUpdateEvent());
                var rootElement = new XElement("CustomPrecedents");
                using (var reader = new XElementReader(localXmlFile, "CustomPrecedent"))
                {
                    while (reader.Read())
                    {
                        var current = reader.Current;
                        var correct = new CustomPrecedent(current);
                        rootElement.Add(correct.CreateListEntry().Data);
                    }
                }
                _repository.SaveCustomPrecedentList(new CustomPrecedentList(rootElement));
            }
            finally
            {
                DomainEvents.RaiseEvent(new FinishedFullUpdateEvent());
            }
        }
    }
}
