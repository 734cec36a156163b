/*
 * Saves the appointments carried by an add-to-list request whose item type is "Appointment".
 * Dependencies come from the constructor or, when null, from the object builder and a new
 * FileResponseManager. CanHandle selects the request, and HandleRequest casts it and saves each
 * appointment in turn.
 */
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
    class AddToAppointmentListRequestHandler : RequestHandler
    {
        private readonly IAppointmentRepository _appointmentRepository;
        protected override IResponseManager ResponseManager { get; }
        public AddToAppointmentListRequestHandler()
            : this(null, null)
        {
        }

        public AddToAppointmentListRequestHandler(IAppointmentRepository appointmentRepository,
                                     IResponseManager responseManager)
        {
            _appointmentRepository = appointmentRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IAppointmentRepository>();
            ResponseManager = responseManager ?? new FileResponseManager();
        }

        public override bool CanHandle(Request request)
        {
            return request.Header.Action == RequestAction.AddToList && request.RequestItems.ItemType == "Appointment";
        }

        protected override void HandleRequest(Request request)
        {
            // The cast throws if the request object is not an AddToAppointmentListRequest, even
            // when the header matched in CanHandle.
            var addToApptListrequest = (AddToAppointmentListRequest)request;
            foreach (Appointment appt in addToApptListrequest.AppointmentList)
            {
                _appointmentRepository.Save(appt);
            }
        }
    }
}
