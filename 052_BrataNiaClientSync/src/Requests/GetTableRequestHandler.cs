/*
 * Handles GetTableRequest by asking the sync data service for all requested tables in one call.
 * Each returned sync file is then passed to the sync file manager in parallel. An error from a
 * single file is logged and collected without stopping the others. Afterwards the handler fails if
 * any file failed or if the service flagged failures.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Services;
using System.Threading.Tasks;
using log4net;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetTableRequestHandler : RequestHandler
    {
        private static readonly ILog log = LogManager.GetLogger("GetTableRequestHandler");

        private readonly ISyncDataService _dataService;
        private readonly ISyncFileManager _syncFileManager;
       
        public GetTableRequestHandler() : this(null, null, null)
        {
        }

        public GetTableRequestHandler(IResponseManager responseManager, ISyncDataService dataService, ISyncFileManager syncFileManager)
        {
            ResponseManager = responseManager ?? new FileResponseManager();
            _dataService = dataService ?? new SyncDataService();
            _syncFileManager = syncFileManager ?? SyncFileManager.GetInstance();
        }

        public override bool CanHandle(Request request)
        {
            return request.GetType() == typeof(GetTableRequest);
        }

        protected override IResponseManager ResponseManager { get; }

        protected override void HandleRequest(Request request)
        {
            var getTableRequest = (GetTableRequest)request;
            var token = ContextManager.CurrentContext.Token;
            // The id list is materialised with ToList before the call. containsFailures is the
            // service's own report and is checked only after every file has been processed.
            var tables = _dataService.GetTables(token, getTableRequest.RequestedTableIdList.ToList(), getTableRequest.Header.RequestId, out var containsFailures);
            // A ConcurrentQueue is used because the ForEach body runs on several threads at once.
            var exceptions = new ConcurrentQueue<Exception>();
            Parallel.ForEach(tables,  syncFile =>
            {
                try
                {
                    log.Debug("Processing table file " + syncFile.SyncFileName);
                    _syncFileManager.HandleSyncFile(syncFile);
                }
                catch (Exception ex)
                {
                    log.Error("Failed to process table file " + syncFile.SyncFileName, ex);
                    exceptions.Enqueue(ex);
                }
            });
            // Per-file exceptions take precedence. If any occurred, the AggregateException is
            // thrown and the containsFailures check is never reached.
            if (exceptions.Count > 0)
                throw new AggregateException(exceptions);
            if (containsFailures)
                throw new Exception("Failed to process one ore more tables");
        }
    }
}
