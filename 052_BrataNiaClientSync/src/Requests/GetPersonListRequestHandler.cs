/*
 * Fetches the full person list from the server and replaces the local person list with it.
 * HandleRequest starts the asynchronous server job and waits 10 seconds, then polls every 2
 * seconds for up to five minutes. It downloads the zipped result named in the response, extracts
 * the first entry into the sync folder and passes that XML to ProcessListFile. ProcessListFile
 * renames the root and saves the list between start and finish full-update events. Both temporary
 * files are deleted only after processing succeeds.
 */
using System;
using System.IO;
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
using BrataNia.Contracts.ServiceContracts;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetPersonListRequestHandler : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ISyncFileService _syncFileService;
        private readonly ICompressionService _compressionService;
        private readonly IPersonRepository _personRepository;
        private readonly string _syncFolder;
        private readonly IQueryService _queryService;
        private readonly ILog _log;

        public GetPersonListRequestHandler() : this(null, null, null, null, null, null)
        {
        }

        public GetPersonListRequestHandler(
            IQueryService queryService,
            ISyncFileService syncFileService,
            IPersonRepository personRepository,
            ICompressionService compressionService,
            string syncFolder,
            IResponseManager responseManager
            )
        {
            _syncFileService = syncFileService ?? new SyncFileService();
            _queryService = queryService ?? new ProxyFactory().CreateQueryServiceProxy();
            _compressionService = compressionService ?? new CompressionService();
            _personRepository = personRepository ?? new FilePersonRepository();
            _responseManager = responseManager ?? new FileResponseManager();
            // Unlike the other dependencies, a null sync folder stays null, and the SyncFolder
            // property then reads the folder from the current context each time it is used.
            _syncFolder = syncFolder;
            _log = LogManager.GetLogger("GetMatterListRequestHandler");
        }

        public override bool CanHandle(Request request)
        {
            return request.Header.Action == RequestAction.GetPersonList;
        }

        protected override IResponseManager ResponseManager
        {
            get { return _responseManager; }
        }

        protected override void HandleRequest(Request request)
        {
            var token = ContextManager.CurrentContext.Token;
            var requestId = request.Header.RequestId;

            _queryService.GetPersonListAsync(token, request.Header.RequestId);

            // The five-minute limit below is measured from after this pause, so the total wait can
            // exceed five minutes by about 10 seconds plus call time.
            Thread.Sleep(10 * 1000);

            TimeSpan maxWaitTime = TimeSpan.FromMinutes(5);
            DateTime startTime = DateTime.Now;

            var response = _queryService.GetResonseOfAsyncRequest(token, requestId);

            // The timeout test runs before each sleep, so the last poll happens near the
            // five-minute mark.
            while (response.ProcessStatus == ResonseOfAsyncRequestProcessStatus.Waiting)
            {
                if (TimeSpan.FromTicks(DateTime.Now.Ticks - startTime.Ticks) > maxWaitTime)
                {
                    throw new TimeoutException("request person list timed out. [RID:" +
                                               request.Header.RequestId + "]");
                }
                Thread.Sleep(2 * 1000); // delay for 2 seconds before polling again.

                response = _queryService.GetResonseOfAsyncRequest(token, requestId);
            }

            if (response.ProcessStatus == ResonseOfAsyncRequestProcessStatus.Error)
            {
                throw new Exception("Error encountered while requesting matter list xml.");
            }

            // The result field is used as the remote path of the zipped person list.
            string remoteXmlFile = response.JsonResult;
            _log.Info("response.JsonResult : " + response.JsonResult);

            string localName = Path.GetFileName(remoteXmlFile);
            if (localName == null)
            {
                throw new InvalidOperationException("response does not contain valid filename " +
                                                    response.JsonResult);
            }

            // SyncFolder is evaluated on each use here, so with no folder injected all three uses
            // resolve through the current context.
            string localZipFile = Path.Combine(SyncFolder, localName); ;
            _syncFileService.DownloadFile(token.FirmId, remoteXmlFile, localZipFile);

            // Only the first entry of the archive is processed, and its name is read before
            // extraction; an empty archive makes First throw.
            var updateXmlFile = _compressionService.GetEntries(localZipFile).First();
            _compressionService.Unzip(localZipFile, SyncFolder, true);
            var localXmlFile = Path.Combine(SyncFolder, updateXmlFile);

            // If processing throws, both cleanup deletes below are skipped and the XML and the zip
            // stay in the sync folder.
            ProcessListFile(localXmlFile);

            // cleanup temp files
            FileHelper.TryDeleteOnce(localXmlFile);
            // cleanup temp files
            FileHelper.TryDeleteOnce(localZipFile);
        }


        /// <summary>
        /// Loads the whole file into memory, unlike the streaming reader used for custom
        /// precedents, and saves it with two changes: the root is renamed to Persons and one
        /// attribute is removed.
        /// </summary>
        private void ProcessListFile(string localXmlFile)
        {
            try
            {
                DomainEvents.RaiseEvent(new StartFullUpdateEvent());
                var xml = XElement.Load(localXmlFile);
                xml.Name = "Persons";
                // Setting an attribute value to null removes the attribute in LINQ to XML, so the
                // saved list carries no LastRowVersionFromBuild.
                xml.SetAttributeValue("LastRowVersionFromBuild", null);
                //don't transcode
                _personRepository.SavePersonListNoMap(new PersonList(xml));
            }
            finally
            {
                // Raised in finally, so the finish event follows the start event even when loading
                // or saving throws.
                DomainEvents.RaiseEvent(new FinishedFullUpdateEvent());
            }
        }


        private string SyncFolder {
            get {
                return _syncFolder ?? ContextManager.CurrentContext.Storage.SyncFolder;
            }
        }
    }
}
