/*
 * An online sync state that serves the full set of requests and runs the background work. The
 * constructor picks a sync or async resync handler from the client config and builds the handler
 * list and the task list that the base Sync runs. It then gets both polling managers, raises
 * EnablePollingEvent, runs the data check, and starts five timed file and metadata tasks.
 * StartPolling starts the polling managers on a background task, and StopPolling stops them.
 * Dispose stops everything once, logging failures instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using log4net;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Tasks;

namespace BrataNia.Client.Sync.State
{
    internal class OnlineState : SyncState
    {
        /// <summary>
        /// Assigned in InitializePollingManager during construction; StopPolling and Dispose expect
        /// them to be set.
        /// </summary>
        private IPollingManager _longPollingManager;
        private IPollingManager _regularPollingManager;
        private readonly List<RequestHandler> _handlers;
        private readonly ILog _log;
        /// <summary>
        /// Multiplier for the arguments passed to each task's Start, e.g. 3 * OneSecond = 3000.
        /// </summary>
        private const int OneSecond = 1000;

        /// <summary>
        /// These five tasks are started in the constructor and stopped in Dispose, and are not part
        /// of the tasks list that Sync runs.
        /// </summary>
        private FileUploadTask _smallFileUploadTask;
        private FileUploadTask _mediumFileUploadTask;
        private FileUploadTask _bigFileUploadTask;
        private FileUploadTask _docRegisterFileUploadTask;
        private DocumentMetaDataTask _documentMetaDataTask;
        private PoisonFolderManager _poisonFolderManager;
        private DocumentFolderManager _documentFolderManager;

        /// <summary>
        /// A flag separate from the base class's, so this class's cleanup runs only once.
        /// </summary>
        private bool _disposed;

        /// <summary>
        /// Passing all nulls selects every default: the default handlers, the default tasks, a new
        /// DataCheckActionManager, and the base class's FileResponseManager.
        /// </summary>
        public OnlineState() : this(null, null, null, null)
        {
        }

        public OnlineState(IResponseManager responseManager, IEnumerable<ISyncTask> tasks,
            IDataCheckActionManager dataCheckManager, params RequestHandler[] handlers) : base(responseManager)
        {
            var config = ClientSyncConfig.Config();
            _log = LogManager.GetLogger("OnlineState");

            // When FullUpdateMode.AsyncEnabled is true the async resync handler is used, otherwise
            // the synchronous one. The choice is fixed for the lifetime of this instance.
            RequestHandler syncRequestHandler = !config.FullUpdateMode.AsyncEnabled
                ? (RequestHandler) new ResyncRequestHandler()
                : new ResyncRequestAsyncHandler();

            // Unlike OfflineState, an empty array also falls back to the defaults, so this state
            // never starts without handlers.
            if (handlers != null && handlers.Any())
                _handlers = new List<RequestHandler>(handlers);
            else
            {
                _handlers = new List<RequestHandler>();
                _handlers.Add(new AuthenticationRequestHandler());
                _handlers.Add(new AddToDocListRequestHandler());
                _handlers.Add(new AddToCustomPrecedentListRequestHandler());
                _handlers.Add(new AddToMatterListRequestHandler());
                _handlers.Add(new AddToAppointmentListRequestHandler());
                _handlers.Add(new AddToTaskListRequestHandler());
                _handlers.Add(new GetFileRequestHandler());
                _handlers.Add(new GetCustomPrecedentChangeHistoryRequestHandler());
                _handlers.Add(new GetTableRequestHandler());
                _handlers.Add(new GetPrecedentRequestHandler());
                _handlers.Add(new GetDocumentRequestHandler());
                _handlers.Add(new GetSearchRequestHandler());
                _handlers.Add(new PutFileRequestHandler());
                _handlers.Add(new DownloadFileRequestHandler());
                _handlers.Add(new GetDocumentHistoryRequestHandler());
                // The resync handler chosen above goes into the list at this position.
                _handlers.Add(syncRequestHandler);
                _handlers.Add(new DeleteSearchRequestHandler());
                _handlers.Add(new SaveSearchTermsAcceptanceRequestHandler());
                _handlers.Add(new DeleteSearchRequestHandler());
                _handlers.Add(new ReconfigRequestHandler());
                _handlers.Add(new SubscribeMatterRequestHandler());
                _handlers.Add(new SubscribeCardRequestHandler());
                _handlers.Add(new SubscribePersonRequestHandler());

                _handlers.Add(new RemoveFromMatterDocListRequestHandler());
                _handlers.Add(new AddToCardListRequestHandler());
                _handlers.Add(new AddToPersonListRequestHandler());
                _handlers.Add(new UpdateBranchInfoRequestHandler());
                _handlers.Add(new DeleteSearchRequestHandler());
                _handlers.Add(new MoveSearchToMatterRequestHandler());
                _handlers.Add(new AddSearchToDocListRequestHandler());
                _handlers.Add(new GetWordTemplateRequestHandler());

                _handlers.Add(new GetWordTemplateVersionListRequestHandler());
                _handlers.Add(new AddToLocalPrecedentChangeListRequestHandler());
                _handlers.Add(new GetMatterListRequestHandler());
                _handlers.Add(new GetCardListRequestHandler());
                _handlers.Add(new GetPersonListRequestHandler());
                _handlers.Add(new GetCustomPrecedentListRequestHandler());
                _handlers.Add(new RestartSyncServiceRequestHandler());
                _handlers.Add(new GetContentAppRequestHandler());
                _handlers.Add(new PauseMessageProcessingRequestHandler());
                _handlers.Add(new ResumeMessageProcessingRequestHandler());

                _handlers.Add(new GetMatterDocListRequestHandler());
                _handlers.Add(new AppSchemaUpdateRequestHandler());
                _handlers.Add(new GetSuperDiaryAppointmentsAndTasksRequestHandler());
                _handlers.Add(new UpdateNordeDorRequestHandler());
            }

            // A null tasks argument loads the default sync tasks. Otherwise the given tasks are
            // appended to the base list that Sync walks.
            if (tasks == null) InitializeTasks();
            else
                this.tasks.AddRange(tasks);

            // The managers are fetched before polling is enabled, so StartPolling and StopPolling
            // have instances to act on.
            InitializePollingManager();

            DomainEvents.RaiseEvent(new EnablePollingEvent());
            // Runs synchronously in the constructor. A failure is logged and construction
            // continues.
            PerformDataCheck(dataCheckManager ?? new DataCheckActionManager());

            // The three size-class tasks and the metadata task use the "documents" entity type,
            // and the register task uses "DocRegistry".
            _smallFileUploadTask = new SmallFileUploadTask().SetFileEntityType("documents");
            _mediumFileUploadTask = new MediumFileUploadTask().SetFileEntityType("documents");
            _bigFileUploadTask = new BigFileUploadTask().SetFileEntityType("documents");
            _docRegisterFileUploadTask = new DocumentRegisterFileUploadTask().SetFileEntityType("DocRegistry");
            _documentMetaDataTask = new DocumentMetaDataTask();

            // The second argument grows with file size: 3000 for small, 5000 for medium and 10000
            // for big. The register task gets 10000 and 2000.
            _smallFileUploadTask.Start(OneSecond, 3 * OneSecond);
            _mediumFileUploadTask.Start(OneSecond, 5 * OneSecond);
            _bigFileUploadTask.Start(OneSecond, 10 * OneSecond);
            _docRegisterFileUploadTask.Start(10 * OneSecond, 2 * OneSecond);
            _documentMetaDataTask.Start(OneSecond, 3 * OneSecond);

            // Created last; if construction fails before this point, Dispose's try block catches
            // the resulting error and logs it as a warning.
            _poisonFolderManager = new PoisonFolderManager();
            _documentFolderManager = new DocumentFolderManager();
        }

        /// <summary>
        /// Sync runs these tasks in the order they are added here.
        /// </summary>
        private void InitializeTasks()
        {
            tasks.Add(new SyncFirmInfoTask());
            tasks.Add(new SyncMatterTask());
            tasks.Add(new SyncMatterDocFolderTask());
            tasks.Add(new SyncCardTask());
            tasks.Add(new SyncPersonTask());
            tasks.Add(new SyncDocumentTask());
            tasks.Add(new SyncContainerTask());
            tasks.Add(new SyncCustomPrecedentTask());
            tasks.Add(new SyncStaffTask());
            tasks.Add(new SyncTaskTask());
            tasks.Add(new SyncAppointmentTask());
            tasks.Add(new SyncActivityTask());
            tasks.Add(new SyncTaskTemplateTask());
            tasks.Add(new SyncSearchOrderTask());
            tasks.Add(new SyncLocalPrecedentChangeTask());
            tasks.Add(new SyncRecurringMatterTask());
            tasks.Add(new SyncMailingTask());
        }

        private void InitializePollingManager()
        {
            _regularPollingManager = new PollingManagerFactory().GetRegularPollingManager();
            _longPollingManager = new PollingManagerFactory().GetLongPollingManager();
        }


        /// <summary>
        /// Catches every exception, so a failed data check never stops the state from coming
        /// online.
        /// </summary>
        private void PerformDataCheck(IDataCheckActionManager dataCheckManager)
        {
            try
            {
                dataCheckManager.PerformActions();
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        /// <summary>
        /// True when at least one handler accepts the request; otherwise the base class sends
        /// Rejected.
        /// </summary>
        protected override bool CanHandleRequest(Request request)
        {
            return _handlers.Find(h => h.CanHandle(request)) != null;
        }

        public override string ToString()
        {
            return "OnlineState";
        }

        protected override void HandleRequest(Request request)
        {
            // Unlike the other states, a disposed OnlineState only logs a warning and still
            // handles the request.
            if (_disposed) Log.Warn("disposed but still received requests");
            var handled = false;
            // Every matching handler runs, not just the first, and handled records that at least
            // one ran.
            foreach (var h in _handlers.Where(h => h.CanHandle(request)))
            {
                handled = true;
                h.Handle(request);
            }

            // The base class calls this only after CanHandleRequest found a match, so this error
            // appears only if no handler accepts the request when asked a second time.
            if (!handled)
            {
                Log.Error(string.Format("No handler registered for request {0}", request.Header.Action));
            }
        }

        public override SyncState StartPolling()
        {
            // Starting runs on a thread-pool task, so this returns before polling has begun, and
            // start failures are only logged.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    _regularPollingManager.Start();
                    _longPollingManager.Start();
                }
                catch (Exception e)
                {
                    _log.Error(e);
                }
            });
            return this;
        }

        /// <summary>
        /// Stops both managers synchronously on the calling thread.
        /// </summary>
        public override SyncState StopPolling()
        {
            _regularPollingManager.Stop();
            _longPollingManager.Stop();
            return this;
        }

        protected override void Dispose(bool disposing)
        {
            // A repeated Dispose returns before reaching the base class.
            if (_disposed) return;
            _disposed = true;
            // All stops share one try block, so an exception skips the remaining stops, but
            // base.Dispose below still unsubscribes.
            try
            {
                _poisonFolderManager.Dispose();
                _longPollingManager.Stop();
                _regularPollingManager.Stop();
                _documentFolderManager.Dispose();
                _smallFileUploadTask.Stop();
                _mediumFileUploadTask.Stop();
                _bigFileUploadTask.Stop();
                _docRegisterFileUploadTask.Stop();
                _documentMetaDataTask.Stop();
            }
            catch (Exception e)
            {
                Log.Warn(e);
            }

            base.Dispose(disposing);
        }
    }
}
