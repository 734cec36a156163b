/*
 * Refreshes SuperDiary tasks and appointments for each matter named in the request. For each
 * matter id it blocks on the SuperDiary client's asynchronous call. It then replaces the matter's
 * stored tasks in the matter repository and its appointments in the appointment repository.
 * Matters are processed one at a time, so an exception stops the rest.
 */
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Repositories;
using BrataNia.SuperDiary;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetSuperDiaryAppointmentsAndTasksRequestHandler : RequestHandler
    {
        private readonly ISuperDiaryClient _superDiaryClient;
        private readonly IMatterRepository _matterRepo;
        private readonly IAppointmentRepository _appointmentRepository;
        private readonly ILog _log;

        public GetSuperDiaryAppointmentsAndTasksRequestHandler() : this(null, null, null, null)
        {
        }

        public GetSuperDiaryAppointmentsAndTasksRequestHandler(IResponseManager responseManager, 
            ISuperDiaryClient superDiaryClient, 
            IMatterRepository matterRepo,
            IAppointmentRepository appointmentRepository)
        {
            ResponseManager = responseManager ?? new FileResponseManager();
            _superDiaryClient = superDiaryClient ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISuperDiaryClient>();
            _matterRepo = matterRepo ?? new FileMatterRepository();
            _appointmentRepository = appointmentRepository ?? new FileAppointmentRepository();
            _log = LogManager.GetLogger("GetSuperDiaryAppointmentsAndTasksRequestHandler");
        }

        public override bool CanHandle(Request request)
        {
            // Exact type comparison, so only a GetSuperDiaryAppointmentsAndTasksRequest itself,
            // not a subclass, is handled and the cast below holds.
            return request.GetType() == typeof(GetSuperDiaryAppointmentsAndTasksRequest);
        }

        protected override IResponseManager ResponseManager { get; }

        protected override void HandleRequest(Request request)
        {
            var token = ContextManager.CurrentContext.Token;
            // The client receives the raw token value rather than the AccessToken object.
            var tokenValue = token.Token;

            var r = (GetSuperDiaryAppointmentsAndTasksRequest)request;

            foreach (var matterId in r.MatterIds)
            {
                // GetAwaiter().GetResult() blocks this thread until the call completes and
                // rethrows a failure as its original exception instead of wrapping it in an
                // AggregateException.
                var superDiaryAppointmentsAndTasks =_superDiaryClient.GetAppointmentsAndTasksAsync(tokenValue, matterId).GetAwaiter().GetResult();
                _log.Debug($"Downloaded SuperDiary appointments and tasks for matter {matterId}");
                // Tasks are replaced before appointments; if the appointment replacement throws,
                // this matter keeps its new tasks alongside its old appointments.
                _matterRepo.ReplaceSuperDiaryTasks(matterId, superDiaryAppointmentsAndTasks.Tasks);
                _appointmentRepository.ReplaceSuperDiaryAppointments(matterId, superDiaryAppointmentsAndTasks.Appointments);
                _log.Debug($"SuperDiary appointments and tasks OK for matter {matterId}");
            }
        }
    }
}
