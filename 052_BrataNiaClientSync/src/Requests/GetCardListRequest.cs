/*
 * Fetches the full card list from the query service and stores it locally. HandleRequest starts an
 * asynchronous server job keyed by the request id, polls until it finishes, downloads the zip it
 * names into the sync folder and unzips it. The first entry goes to ProcessCardListFile, which
 * rewrites the XML root and saves it through the card repository between start and finish
 * full-update events. The temporary zip and XML are deleted only when every step before them
 * succeeds.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using log4net;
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
namespace BrataNia.Client.Sync.Requests
{
    class GetCardListRequest : Request
    {
        public GetCardListRequest() : base() { }
    }

    class GetCardListRequestHandler : RequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ISyncFileService _syncFileService;
        private readonly ICompressionService _compressionService;
        private readonly ICardRepository _cardRepository;
        private readonly IQueryService _queryService;
        private readonly string _syncFolder;
        private readonly ILog _log;

        public GetCardListRequestHandler() : this(null, null, null, null, null, null) { }

        public GetCardListRequestHandler(IQueryService queryService, ISyncFileService syncFileService, ICardRepository cardRepository,
                                         ICompressionService compressionService, string syncFolder, IResponseManager responseManager)
        {
            _syncFileService = syncFileService ?? new SyncFileService();
            _queryService = queryService ?? new ProxyFactory().CreateQueryServiceProxy();
            _compressionService = compressionService ?? new CompressionService();
            _cardRepository = cardRepository ?? new FileCardRepository();
            _responseManager = responseManager ?? new FileResponseManager();
            // A null sync folder is not replaced here; SyncFolder then reads the current context's
            // storage folder at each use.
            _syncFolder = syncFolder;
            _log = LogManager.GetLogger("GetCardListRequestHandler");
        }

        public override bool CanHandle(Request request)
        {
            return request.Header.Action == RequestAction.GetCardList;
        }

        protected override IResponseManager ResponseManager => _responseManager;

        protected override void HandleRequest(Request request)
        {
            var accessToken = ContextManager.CurrentContext.Token;
            var taskrequestId = request.Header.RequestId;

            _queryService.GetCardListAsync(accessToken,
                                             request.Header.RequestId);

            // requestTime is taken after the job is started and before the first 10-second wait,
            // so the five-minute limit includes that wait; later polls are about two seconds
            // apart.
            DateTime requestTime = DateTime.Now;
            System.Threading.Thread.Sleep(10000);
            var response = _queryService.GetResonseOfAsyncRequest(accessToken, taskrequestId);
            while (response.ProcessStatus == ResonseOfAsyncRequestProcessStatus.Incomplete)
            {
                if (TimeSpan.FromTicks((DateTime.Now.Ticks - requestTime.Ticks)) > TimeSpan.FromMinutes(5))
                    throw new TimeoutException("requesting card list timed out.");
                System.Threading.Thread.Sleep(2000);
                response = _queryService.GetResonseOfAsyncRequest(accessToken, taskrequestId);
            }

            // Only Incomplete and Error are tested, so any other status is treated as a finished
            // job.
            if (response.ProcessStatus == ResonseOfAsyncRequestProcessStatus.Error)
                throw new Exception("Error encountered while requesting matter list xml.");
            // JsonResult carries the server path of the zip, and only its file-name part is reused
            // for the local copy: a result ending in cards.zip downloads to cards.zip inside the
            // sync folder.
            string xmlFile = response.JsonResult;
            _log.Info("response.JsonResult : " + response.JsonResult);
            var filename = Path.GetFileName(xmlFile);
            if (filename == null)
                throw new InvalidOperationException("response does not contain valid filename " + response.JsonResult);

            string localZipFile = Path.Combine(SyncFolder, filename);
            _syncFileService.DownloadFile(accessToken.FirmId, xmlFile, localZipFile);
            // Only the first archive entry is processed; an empty archive makes First throw before
            // anything is unzipped.
            string xmlFileName = _compressionService.GetEntries(localZipFile).First();
            _compressionService.Unzip(localZipFile, SyncFolder, true);
            string localXmlFile = Path.Combine(SyncFolder, xmlFileName);
            ProcessCardListFile(localXmlFile);
            FileHelper.TryDeleteOnce(localXmlFile);
            FileHelper.TryDeleteOnce(localZipFile);

        }

        private void ProcessCardListFile(string localXmlFile)
        {
            try
            {
                // The finally block makes the finished event follow the start event even when
                // loading or saving throws.
                DomainEvents.RaiseEvent(new StartFullUpdateEvent());

                XElement file = XElement.Load(localXmlFile);
                // The root is renamed to Cards, and because setting an attribute to null removes
                // it, LastRowVersionFromBuild is dropped before the XML is wrapped in a CardList.
                file.Name = "Cards";
                file.SetAttributeValue("LastRowVersionFromBuild", null);
                _cardRepository.SaveCardList(new CardList(file));
            }
            finally
            {
                DomainEvents.RaiseEvent(new FinishedFullUpdateEvent());
            }


        }

        private string SyncFolder
        {
            get { return _syncFolder ?? ContextManager.CurrentContext.Storage.SyncFolder; }
        }
    }
}
