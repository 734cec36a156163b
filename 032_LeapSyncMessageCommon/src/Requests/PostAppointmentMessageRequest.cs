/*
 * Appointment update sent through the matter-subscription base request. ToMessage ties the
 * appointment id to its matter, and Validate requires both the id and the XML.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/appointment
    //This request makes sure we only send relevant messages to relevant users and instances
    public class PostAppointmentMessageRequest : PostMessageToInstancesSubscribedToTheMatterRequest
    {
        public Guid AppointmentId { get; set; }

        public string AppointmentXml { get; set; }

        protected override MessageType MessageType => MessageType.UpdateAppointment;

        /// <summary>
        /// DiscardType.None, unlike the RecordIdAndMessageType or MessageType settings used by most
        /// requests in this folder.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.None;

        protected override string ApiUrl => "api/v1/type/appointment";

        protected override string MessageXml => AppointmentXml;

        public override Message ToMessage()
        {
            var message = base.ToMessage();

            // RecordId is the appointment itself. ParentRecordId takes MatterId, which this class
            // does not declare, so it comes from the matter-subscription base.
            message.RecordId = AppointmentId;
            message.ParentRecordId = MatterId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // The checks run in order after the base ones, so a request missing both values
            // reports AppointmentId first.
            if (AppointmentId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(AppointmentId)} must not be empty.");
            }

            if (string.IsNullOrWhiteSpace(AppointmentXml))
            {
                throw new BadDataException($"{nameof(AppointmentXml)} must not be null or empty.");
            }
        }
    }
}
