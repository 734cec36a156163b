/*
 * Shared base for resync handlers, holding query, file and repository dependencies plus three
 * helpers that refresh local reference data. Each null constructor argument is replaced by a
 * default: a query service proxy, a new SyncFileService, or a repository from the object builder.
 * The billing description and special fee helpers log and swallow their errors, so a subclass can
 * call them without one failure aborting the rest of the resync.
 */
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Responses;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
    abstract class ResyncBaseRequestHandler : RequestHandler
    {
        protected readonly IQueryService QueryService;
        protected readonly ISyncFileService FileService;
        private readonly IAccountingDataRepository _accountingDataRepo;
        private readonly ITimesheetRepository _timesheetRepo;
        private readonly IContentDatabaseRepository _contentDatabaseRepository;

        protected ResyncBaseRequestHandler()
            : this(null, null, null, null, null)
        {
        }

        protected ResyncBaseRequestHandler(IQueryService queryService, ISyncFileService fileService, IAccountingDataRepository accountingDataRepository, ITimesheetRepository timesheetRepository, IContentDatabaseRepository contentDatabaseRepository)
        {
            QueryService = queryService ?? new ProxyFactory().CreateQueryServiceProxy();
            FileService = fileService ?? new SyncFileService();
            _accountingDataRepo = accountingDataRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IAccountingDataRepository>();
            _timesheetRepo = timesheetRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ITimesheetRepository>();
            _contentDatabaseRepository = contentDatabaseRepository ??
                                         ObjectBuilderFactory.Instance()
                                                             .GetBuilder()
                                                             .Get<IContentDatabaseRepository>();
        }

        /// <summary>
        /// Supplied by each subclass; the fetch helpers log the errors they catch here.
        /// </summary>
        protected abstract ILog Log { get; }

        protected void FetchAccountingAdminData()
        {
            try
            {
                AccessToken token = ContextManager.CurrentContext.Token;
                string json = QueryService.GetBillingDescriptions(token);
                _accountingDataRepo.SaveBillingDescription(json);
            }
            catch (System.Exception e)
            {
                Log.Error(e);
            }
        }

        protected void FetchSpecialFees()
        {
            try
            {
                AccessToken token = ContextManager.CurrentContext.Token;
                // A result that is not JsonSyncData fails this cast, and the catch below logs it
                // like any other error.
                var data = (JsonSyncData)QueryService.QueryData(token, SyncDataType.SpecialFee, null);
			
                string json = data.JsonContent;

                // A null or empty payload leaves the timesheet repository untouched.
                if (!string.IsNullOrEmpty(json))
                {
                    _timesheetRepo.SaveSpecialFees(json);
                }
            }
            catch (System.Exception e)
            {
                Log.Error(e);
            }
        }

        /// <summary>
        /// Unlike the other two helpers, this one does not catch, so its errors propagate to the
        /// caller.
        /// </summary>
        protected void FetchContentDatabase()
        {
            _contentDatabaseRepository.EnsureLeapDatabase();
        }

    }
}
