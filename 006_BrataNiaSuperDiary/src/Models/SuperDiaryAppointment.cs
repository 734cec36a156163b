/*
 * Models a diary appointment that moves between JSON, through the Newtonsoft property names, and
 * XML, through the XmlHelper extension methods. FromXml fills every property from an element tree,
 * and ToXml builds one back under an Appointment root. The nested User, Meeting,
 * SuperDiaryCalendar and SuperDiaryAttachment objects each convert themselves under an element
 * name the caller passes in. ToXml also writes a derived OriginalDate, computed by GetOriginalDate
 * from StartDate and Timezone, which FromXml never reads.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Leap.Common.XmlHelper;
using Newtonsoft.Json;
using System.Xml.Linq;

namespace BrataNia.SuperDiary.Models
{
    public class SuperDiaryAppointment
    {
        /// <summary>
        /// The id goes to JSON as clientId but to XML as AppointmentId.
        /// </summary>
        [JsonProperty("clientId")]
        public Guid AppointmentId { get; set; }
        [JsonProperty("subject")]
        public string Subject { get; set; }
        [JsonProperty("body")]
        public string Body { get; set; }
        [JsonProperty("location")]
        public string Location { get; set; }
        /// <summary>
        /// GetOriginalDate treats this value as UTC.
        /// </summary>
        [JsonProperty("start")]
        public DateTime StartDate { get; set; }
        [JsonProperty("end")]
        public DateTime EndDate { get; set; }
        [JsonProperty("isAllDay")]
        public bool AllDayEvent { get; set; }
        [JsonProperty("matterId")]
        public Guid MatterId { get; set; }

        [JsonProperty("matterNo")]
        public string MatterNo { get; set; }
        [JsonProperty("importance")]
        public int Importance { get; set; }
        /// <summary>
        /// Must be an id that TimeZoneInfo knows on the host, because ToXml resolves it.
        /// </summary>
        [JsonProperty("timezone")]
        public string Timezone { get; set; }
        [JsonProperty("criticalDateId")]
        public string CriticalDateId { get; set; }
        [JsonProperty("isConfirmed")]
        public bool IsConfirmed { get; set; }
        [JsonProperty("reminder")]
        public int Reminder { get; set; }
        [JsonProperty("attendees")]
        public List<User> Attendees { get; set; }
        [JsonProperty("attachments")]
        public List<SuperDiaryAttachment> Attachments { get; set; }
        [JsonProperty("organizer")]
        public User Organizer { get; set; }
        [JsonProperty("deleted")]
        public bool Deleted { get; set; }
        [JsonProperty("onlineMeeting")]
        public Meeting OnlineMeeting { get; set; }
        [JsonProperty("calendar")]
        public SuperDiaryCalendar Calendar { get; set; }

        /// <summary>
        /// Reads the element names that ToXml writes, including the spellings Organiser and Online,
        /// so ToXml output can be read back.
        /// </summary>
        public void FromXml(XElement appointmentXml)
        {
            AppointmentId = appointmentXml.Get<Guid>("AppointmentId");
            Subject = appointmentXml.Get<string>("Subject");
            Body = appointmentXml.Get<string>("Body");
            Location = appointmentXml.Get<string>("Location");
            StartDate = appointmentXml.Get<DateTime>("StartDate");
            EndDate = appointmentXml.Get<DateTime>("EndDate");
            AllDayEvent = appointmentXml.GetOptional<bool>("AllDayEvent");
            MatterId = appointmentXml.Get<Guid>("MatterId");
            MatterNo = appointmentXml.GetOptional<string>("MatterNo");
            Importance = appointmentXml.GetOptional<int>("Importance");
            Timezone = appointmentXml.Get<string>("Timezone");
            CriticalDateId = appointmentXml.GetOptional<string>("CriticalDateId");
            IsConfirmed = appointmentXml.GetOptional<bool>("IsConfirmed");
            // A lookup that yields null falls back to 15, while a present value such as 0 is kept.
            Reminder = appointmentXml.GetOptional<int?>("Reminder") ?? 15;
            // Each Attendee child under Attendees becomes a User, and each Attachment child
            // becomes a SuperDiaryAttachment, in document order.
            Attendees = appointmentXml.FindMany("Attendees/Attendee")
                .Select(a => a.ToObject<User>())
                .ToList();
            Attachments = appointmentXml.FindMany("Attachments/Attachment")
                    .Select(a => a.ToObject<SuperDiaryAttachment>())
                    .ToList();
            Organizer =  appointmentXml.Find("Organiser").ToObject<User>();
            // Any non-zero DeleteCode counts as deleted; ToXml writes only 1 or 0, so a code of 2
            // read here goes back out as 1.
            Deleted = appointmentXml.Get<int>("DeleteCode") != 0;
            OnlineMeeting = appointmentXml.Find("Online").ToObject<Meeting>();
            Calendar = appointmentXml.Find("Calendar").ToObject<SuperDiaryCalendar>();
        }
        /// <summary>
        /// Null Attendees or Attachments still produce an empty wrapper element. A null Organizer,
        /// OnlineMeeting or Calendar leaves that element out, because XElement skips null content.
        /// A Timezone that does not resolve makes GetOriginalDate throw, so this whole call fails.
        /// </summary>
        public virtual XElement ToXml()
        {
            return new XElement("Appointment",
                new XElement("AppointmentId", AppointmentId),
                new XElement("Subject", Subject),
                new XElement("Body", Body),
                new XElement("Location", Location),
                new XElement("StartDate", StartDate),
                new XElement("OriginalDate", GetOriginalDate()),
                new XElement("EndDate", EndDate),
                new XElement("AllDayEvent", AllDayEvent),
                new XElement("MatterId", MatterId),
                new XElement("MatterNo", MatterNo),
                new XElement("Importance", Importance),
                new XElement("Timezone", Timezone),
                new XElement("CriticalDateId", CriticalDateId),
                new XElement("IsConfirmed", IsConfirmed),
                new XElement("Reminder", Reminder),
                new XElement("Attendees", Attendees?.Select(a => a.ToXml("Attendee"))),
                new XElement("Attachments", Attachments?.Select(a => a.ToXml("Attachment"))),
                Organizer?.ToXml("Organiser"),
                new XElement("DeleteCode", Convert.ToInt32(Deleted)),
                OnlineMeeting?.ToXml("Online"),
                Calendar?.ToXml("Calendar"));
        }

        /// <summary>
        /// Converts the UTC StartDate to wall-clock time in the Timezone zone and appends that
        /// zone's offset at that instant, so daylight saving is taken into account. For a zone at
        /// UTC+10, 23:30 UTC becomes 09:30 the next day with a +10:00 suffix. A StartDate of Local
        /// kind makes ConvertTimeFromUtc throw.
        /// </summary>
        private string GetOriginalDate()
        {
            var tz = TimeZoneInfo.FindSystemTimeZoneById(Timezone);
            var startLocal = TimeZoneInfo.ConvertTimeFromUtc(StartDate, tz);
            var startLocalWithOffset = new DateTimeOffset(startLocal, tz.GetUtcOffset(startLocal));
            return startLocalWithOffset.ToString("yyyy-MM-ddTHH:mm:sszzz");
        }

        /// <summary>
        /// Adds an appointment-specific calendar UID and Guid to the base user; JSON leaves both
        /// out when they are null.
        /// </summary>
        public class User : SuperDiaryUser
        {
            [JsonProperty("calUID", NullValueHandling = NullValueHandling.Ignore)]
            public string GlobalAppointmentId { get; set; }

            [JsonProperty("appointmentGuid", NullValueHandling = NullValueHandling.Ignore)]
            public Guid? AppointmentGuid { get; set; }

            /// <summary>
            /// Base fields are read first, then both extra values with GetOptional.
            /// </summary>
            public override void FromXml(XElement xml)
            {
                base.FromXml(xml);

                GlobalAppointmentId = xml.GetOptional<string>("GlobalAppointmentId");
                AppointmentGuid = xml.GetOptional<Guid?>("AppointmentGuid");
            }

            /// <summary>
            /// Appends the two extra elements after whatever the base writes, so they are always
            /// present, empty when null.
            /// </summary>
            public override XElement ToXml(string rootName)
            {
                var xml = base.ToXml(rootName);
                xml.Add(new XElement("GlobalAppointmentId", GlobalAppointmentId));
                xml.Add(new XElement("AppointmentGuid", AppointmentGuid));

                return xml;
            }
        }

        /// <summary>
        /// Describes the online meeting attached to an appointment; Provider and ProviderMeetingId
        /// are required when reading XML.
        /// </summary>
        public class Meeting : IXmlSerializable
        {
            [JsonProperty("meetingId", NullValueHandling = NullValueHandling.Ignore)]
            public Guid? MeetingId { get; set; }
            [JsonProperty("provider")]
            public string Provider { get; set; }
            [JsonProperty("providerMeetingId")]
            public string ProviderMeetingId { get; set; }

            public virtual void FromXml(XElement xml)
            {
                MeetingId = xml.GetOptional<Guid?>("MeetingId");
                Provider = xml.Get<string>("Provider");
                ProviderMeetingId = xml.Get<string>("ProviderMeetingId");
            }

            /// <summary>
            /// IsOnline is derived: it is true only when ProviderMeetingId has non-whitespace text,
            /// and FromXml does not read it back.
            /// </summary>
            public virtual XElement ToXml(string rootName = "Online")
            {
                return new XElement(rootName,
               new XAttribute("IsOnline", !string.IsNullOrWhiteSpace(ProviderMeetingId)),
               new XElement("MeetingId", MeetingId),
               new XElement("Provider", Provider),
               new XElement("ProviderMeetingId", ProviderMeetingId));
            }
        }

        /// <summary>
        /// Names the calendar an appointment belongs to and its owner's email; FromXml reads both
        /// with Get.
        /// </summary>
        public class SuperDiaryCalendar : IXmlSerializable
        {
            [JsonProperty("calendarName")]
            public string CalendarName { get; set; }
            [JsonProperty("calendarOwnerEmail")]
            public string CalendarOwnerEmail { get; set; }

            public virtual void FromXml(XElement xml)
            {
                CalendarName = xml.Get<string>("CalendarName");
                CalendarOwnerEmail = xml.Get<string>("CalendarOwnerEmail");
            }

            public virtual XElement ToXml(string rootName = "Calendar")
            {
                return new XElement(rootName,
               new XElement("CalendarName", CalendarName),
               new XElement("CalendarOwnerEmail", CalendarOwnerEmail));
            }
        }
    }
}
