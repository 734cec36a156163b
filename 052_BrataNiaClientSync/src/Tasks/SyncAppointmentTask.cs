/*
 * Drains the appointment change queue and sends each queued appointment to one of two back ends.
 * TrySync reads the item's XML. Items with a SuperDiaryAppointmentId element or an Action value go
 * to the SuperDiary client, and all others go to the sync data service. On success the item is
 * removed from the change queue; on failure its AppointmentId is logged and it is moved to the
 * poison queue. The SuperDiary calls are asynchronous but are blocked on here, so each call has
 * finished or thrown before TrySync returns.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.SuperDiary;
using BrataNia.SuperDiary.Models;
using System;
using System.Runtime.CompilerServices;
using System.Xml.Linq;
using log4net;
using Leap.Common.XmlHelper;

namespace BrataNia.Client.Sync.Tasks
{
    internal class SyncAppointmentTask : AbstractSyncTask<XElement>
    {
        private readonly ISyncDataService _dataService;
        private readonly IAppointmentRepository _appointmentRepository;
        private readonly ICommonLeapDataRepository _commonRepo;
        private readonly ILog _log;
        private readonly ISuperDiaryClient _superDiaryClient;

        /// <summary>
        /// Passing four nulls makes every dependency fall back to its default. The repository,
        /// SuperDiary client and data service come from the object builder, and the common
        /// repository is a new FileCommonLeapDataRepository.
        /// </summary>
        public SyncAppointmentTask() : this(null,null,null,null)
        {
        }

        public SyncAppointmentTask(IAppointmentRepository appointmentRepository, ICommonLeapDataRepository commonRepo, ISuperDiaryClient superDiaryClient, ISyncDataService dataService) : base("SyncAppointmentTask")
        {
            _appointmentRepository = appointmentRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IAppointmentRepository>();
            _commonRepo = commonRepo ?? new FileCommonLeapDataRepository();
            _superDiaryClient = superDiaryClient ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISuperDiaryClient>();
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
            _log = LogManager.GetLogger("SyncAppointmentTask");
        }

        protected override BaseData<XElement> GetNext()
        {
            return _appointmentRepository.GetFromChangeQueue();
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            var appointment = (Appointment) data;
            _appointmentRepository.RemoveFromChangeQueue(appointment);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var appointment = (Appointment) data;
            _log.Error("sync appointment failed " + appointment.AppointmentId);
            _appointmentRepository.MoveToPoisonQueue(appointment);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // Routing depends only on the XML, so an appointment marked for SuperDiary never
            // reaches the sync data service.
            if (IsSuperDiaryAppointment(data.Data))
            {
                // An Action value marks a matter-assignment change. It is handled on its own and
                // the method returns, so DeleteCode and the appointment body are never read for
                // such items.
                var action = data.Data.GetEnumOptional<SuperDiaryAction?>("Action");
                if (action != null)
                {
                    switch (action.Value)
                    {
                        case SuperDiaryAction.Assign_To_Matter:
                            var request = new AssignSuperDiaryAppointmentToMatter();
                            request.FromXml(data.Data);
                            // GetAwaiter().GetResult() blocks until the call completes and
                            // rethrows its exception unwrapped rather than as an
                            // AggregateException, so a failed call escapes TrySync directly.
                            _superDiaryClient.AssignAppointmentToMatterAsync(ContextManager.CurrentContext.Token.Token, request).GetAwaiter().GetResult();
                            break;
                        case SuperDiaryAction.Remove_From_Matter:
                            _superDiaryClient.RemoveAppointmentFromMatterAsync(ContextManager.CurrentContext.Token.Token, data.Data.Get<Guid>("AppointmentId")).GetAwaiter().GetResult();
                            break;
                        default:
                            // Any other Action value throws out of TrySync with the action name as
                            // the message, so the item is not silently treated as synced.
                            throw new NotSupportedException(action.Value.ToString());
                    }
                    return;
                }
                // A nonzero DeleteCode means delete by AppointmentId. Zero falls through to
                // create-or-update.
                var deleteCode = data.Data.Get<int>("DeleteCode");
                if (deleteCode != 0)
                {
                    _superDiaryClient.DeleteAppointmentAsync(ContextManager.CurrentContext.Token.Token, data.Data.Get<Guid>("AppointmentId")).GetAwaiter().GetResult();
                    return;
                }
                // With no Action and a DeleteCode of zero, the whole XML is mapped into a
                // SuperDiaryAppointment and sent as a create-or-update.
                var appointment = new SuperDiaryAppointment();
                appointment.FromXml(data.Data);
                _superDiaryClient.CreateOrUpdateAppointmentAsync(ContextManager.CurrentContext.Token.Token, appointment).GetAwaiter().GetResult();
            }
            else
            {
                // Appointments with neither SuperDiary marker go through the sync data service as
                // the Appointment itself.
                var appointment = (Appointment) data;
                _dataService.SyncAppointment(appointment);
            }
        }

        /// <summary>
        /// Returns true as soon as a SuperDiaryAppointmentId element exists, whatever its content,
        /// so even an empty one routes to SuperDiary. Otherwise it returns true only when Action
        /// yields a SuperDiaryAction value.
        /// </summary>
        private static bool IsSuperDiaryAppointment(XElement appointmentXml)
        {
            if (appointmentXml.Element("SuperDiaryAppointmentId") != null)
                return true;
            var action = appointmentXml.GetEnumOptional<SuperDiaryAction?>("Action");
            return action != null;
        }
    }
}
