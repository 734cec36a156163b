/*
 * Saves an appointment sent as XML in an update-appointment message. The XML is parsed into an
 * Appointment and handed to the appointment repository, which comes from the shared object builder
 * when none is supplied.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Messaging
{
    class UpdateAppointmentMessageHandler : AbstractMessageHandler
    {
        private readonly IAppointmentRepository _repository;
        private readonly ILog _log;
        public UpdateAppointmentMessageHandler()
            : this(null)
        {
        }

        public UpdateAppointmentMessageHandler(IAppointmentRepository repository)
            : base(MessageType.UpdateAppointment)
        {
            _repository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IAppointmentRepository>();
            // Copies the base class logger, so entries carry this handler's type name.
            _log = Log;
        }

        public override void Handle(Message message)
        {
            // Empty or whitespace XML is logged as an error and Handle returns normally, so
            // nothing is saved and no exception reaches the caller.
            if (string.IsNullOrWhiteSpace(message.MessageXml))
            {
                _log.Error("update appointment message has no message xml.");
                return;
            }

            var appointment = new Appointment(XElement.Parse(message.MessageXml));
            _repository.Save(appointment);
        }
    }
}
