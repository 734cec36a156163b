/*
 * Handles GetTimesheetDataRequest by fetching raw timesheet data for the current context's token.
 * The data is wrapped in a TimesheetData model and saved through the timesheet repository. The
 * request's own contents are not read. Null constructor arguments fall back to the default
 * service, the file repository and the file response manager.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetTimesheetDataRequestHandler : BrataNia.Client.Sync.Requests.RequestHandler
    {
        private readonly ISyncDataService _dataService;
        private readonly ITimesheetRepository _repo;
        private readonly IResponseManager _responseManager;

        public GetTimesheetDataRequestHandler() : this(null, null, null)
        {
        }

        /// <summary>
        /// The parameter order differs from some sibling handlers: the data service comes first and
        /// the response manager last. Check positions when passing arguments.
        /// </summary>
        public GetTimesheetDataRequestHandler(
                                        ISyncDataService dataService, 
                                        ITimesheetRepository repo,
                                        IResponseManager responseManager)
        {
            _dataService = dataService ?? new SyncDataService();
            _repo = repo ?? new FileTimesheetRepository();
            _responseManager = responseManager ?? new FileResponseManager();
        }

        public override bool CanHandle(Request request)
        {
            // Uses is, so subclasses of GetTimesheetDataRequest also match.
            return request is GetTimesheetDataRequest;
        }

        protected override IResponseManager ResponseManager { get { return _responseManager; } }

        protected override void HandleRequest(Request request)
        {
            var token = ContextManager.CurrentContext.Token;
            var rawTimesheetData = _dataService.GetTimesheetData(token);
            var timesheetData = new TimesheetData(rawTimesheetData);
            _repo.Save(timesheetData);
        }
    }
}
