using System;
using System.IO;
using System.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Messaging;
using log4net;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetMatterListRequestHandler
        : BrataNia.Client.Sync.Requests.RequestHandler
    {
        public GetMatterListRequestHandler()
            : this(null, null, null, null, null, null)
        {
        }

        public GetMatterListRequestHandler(IQueryService queryService, ISyncFileService syncFileService,
            IMatterListRepository matterListRepository, ICompressionService compressionService,
            string syncFolder, IResponseManager responseManager)
        {
            _syncFileService = syncFileService ?? new SyncFileService();
            _queryService = queryService ?? new ProxyFactory().CreateQueryServiceProxy();
            _compressionService = compressionService ?? new CompressionService();
            _matterListRepository = matterListRepository ?? new FileMatterListRepository();
            _responseManager = responseManager ?? new FileResponseManager();
            _syncFolder = syncFolder;
            _log = LogManager.GetLogger("GetMatterListRequestHandler");
        }
        public override bool CanHandle(Request request)
        {
            return request is GetMatterListRequest;
        }

        protected override IResponseManager ResponseManager
        {
            get { return this._responseManager; }
        }
        protected override void HandleRequest(Request request)
        {
            AccessToken token = ContextManager.CurrentContext.Token;

            var requestId = request.Header.RequestId;

            // request list of matters (a https async web call that only triggers the request to server)
            _queryService.GetNonArchivedMatterListAsync(token, request.Header.RequestId);

            // start polling for the list of matters (another https ascync web call that only triggers the request to server asking for status. 
            // normally it responses with IsProcessed being false while it is still being processed.)
            DateTime startTime = DateTime.Now;
            System.Threading.Thread.Sleep(10000);
            var response = _queryService.GetResonseOfAsyncRequest(token, requestId);
            while (response.ProcessStatus == ResonseOfAsyncRequestProcessStatus.Queued)
            {
                if (TimeSpan.FromTicks(DateTime.Now.Ticks - startTime.Ticks) > TimeSpan.FromMinutes(5))
                    throw new TimeoutException("requesting matter list timed out.");

                System.Threading.Thread.Sleep(2000);
                response = _queryService.GetResonseOfAsyncRequest(token, requestId);
            }

            if (response.ProcessStatus == ResonseOfAsyncRequestProcessStatus.Error)
                throw new Exception("Error encountered while requesting matter list xml.");

            // Download the (zipped) file list to local
            string remoteZippedFile = response.JsonResult;
            _log.Info("response.JsonResult : " + response.JsonResult);
            // the file name is buried in the url, so not so sure about the naming rule. And there might be less secure.
            string localFileNameFromServer = Path.GetFileName(remoteZippedFile);
            if (localFileNameFromServer == null)
                throw new InvalidOperationException("response does not contain valid filename " + response.JsonResult);
            string localZippedFileName = Path.Combine(this.SyncFolder, localFileNameFromServer);
            _syncFileService.DownloadFile(token.FirmId, remoteZippedFile, localZippedFileName);

            // unzip local file
            // get the first entry name
            var firstEntryName = _compressionService.GetEntries(localZippedFileName).First();
            // this would clobber (i.e. overwrite) the first entry which would be 'MatterList'.
            // that's bad that we have no way of knowing the filename from server
            _compressionService.Unzip(localZippedFileName, SyncFolder, true);

            // process the xml
            string localXmlFile = Path.Combine(SyncFolder, firstEntryName);
            ProcessMatterListFile(localXmlFile);
            // remove the file when processing matter list completed
            FileHelper.TryDeleteOnce(localXmlFile);

            // remove zip file on local disk
            FileHelper.TryDeleteOnce(localZippedFileName);
        }

        private void ProcessMatterListFile(String localXmlFile)
        {
            try
            {
                Events.DomainEvents.RaiseEvent(new StartFullUpdateEvent());
                DateTime a = DateTime.Now;

                XElement e = XElement.Load(localXmlFile);
                e.Name = "Matters";
                e.SetAttributeValue("LastRowVersionFromBuild", null);

                _matterListRepository.SaveMatterList(new AllMatterList(e));

                DateTime b = DateTime.Now;
                double seconds = TimeSpan.FromTicks(b.Ticks - a.Ticks).TotalMilliseconds / 1000.0;
                _log.Info(string.Format("rebuild matter list took {0} seconds (not including time spent downloading file from server).", seconds));
            }
            finally
            {
                Events.DomainEvents.RaiseEvent(new FinishedFullUpdateEvent());
            }
        }

        private String SyncFolder
        {
            get
            {
                return this._syncFolder ?? Configuration.ContextManager.CurrentContext.Storage.SyncFolder;
            }
        }

        private readonly IResponseManager _responseManager;
        private readonly ISyncFileService _syncFileService;
        private readonly ICompressionService _compressionService;
        private readonly IMatterListRepository _matterListRepository;
        private readonly IQueryService _queryService;
        private readonly string _syncFolder;
        private readonly ILog _log;
    }
}
