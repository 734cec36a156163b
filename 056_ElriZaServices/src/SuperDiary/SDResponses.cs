/*
 * Request and response shapes exchanged with the diary API as JSON. The service sends
 * SuperDiaryAppointmentRequest and SuperDiaryTaskRequest whole as request bodies.
 * SuperDiaryAppointmentResponse, SuperDiaryTodoResponse and SuperdiaryLinkStatusResponse are
 * produced by Newtonsoft.Json from response content. The other types are nested parts of those
 * shapes or standalone carriers. Several classes expose camel-case or lowercase property names,
 * and those names become the JSON keys as written.
 */
using ElriZa.Services.Logging;
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Net.Http.Headers;
using ElriZa.Services.Utils;
using System.ComponentModel.DataAnnotations;
using Attachment = ElriZa.Services.SuperDiary.AttachmentItem;


namespace ElriZa.Services.SuperDiary
{
    /// <summary>
    /// Most property names here match keys of the anonymous body that PreSaveTaskToMatter builds.
    /// That body names the client key ClientId rather than ClientGuid and adds Subject, OwnerEmail,
    /// Start and DelegationState.
    /// </summary>
    public class LeapTodoOpenExtensionModelProperties
    {
        public string MatterId { get; set; }
        public string MatterNo { get; set; }
        public string FirmId { get; set; }
        public string FromNordeDor { get; set; }
        public bool IsRemoved { get; set; }
        public string TodoGuid { get; set; }
        public string LeapDueDateXML { get; set; }
        public string PrecedentId { get; set; }
        public string PrecedentName { get; set; }
        public string ClientGuid { get; set; }
        public string AssignedTaskFlag { get; set; }
        public string TaskTimezone { get; set; }
        public bool IsBillable { get; set; }
        public bool IsConvertedItem { get; set; }



    }

    public class SuperDiaryAppointmentRequest
    {
        /// <summary>
        /// Both collections start empty rather than null, so callers can add attendees or
        /// attachments straight away and the serialized body carries empty arrays when none are
        /// added.
        /// </summary>
        public SuperDiaryAppointmentRequest()
        {
            Attendees = new List<EmailAddress>();
            Attachments = new List<AttachmentItem>();
        }
        public string Id { get; set; }
        public string Subject { get; set; }
        public string Body { get; set; }
        public string Location { get; set; }
        public DateTime Start { get; set; }
        public DateTime End { get; set; }
        public bool IsAllDay { get; set; }
        public IList<EmailAddress> Attendees { get; set; }
        /// <summary>
        /// Attachment is the file's alias for AttachmentItem, so this holds the same element type
        /// the constructor creates.
        /// </summary>
        public IList<Attachment> Attachments { get; set; }
        public EmailAddress Organizer { get; set; }
        public string MatterId { get; set; }
        public string MatterNo { get; set; }
        public Importance Importance { get; set; }
        public string Timezone { get; set; }
        public string CriticalDateId { get; set; }
        public bool IsConfirmed { get; set; }
        /// <summary>
        /// Computed and not stored. It is true whenever CriticalDateId is non-null and non-empty,
        /// and JsonIgnore keeps it out of Newtonsoft.Json output.
        /// </summary>
        [JsonIgnore]
        public bool IsLinkedToCriticalDate => !string.IsNullOrEmpty(CriticalDateId); // Linked to Critical Date?

        private int? _reminder;
        /// <summary>
        /// -1 is stored as null, so setting -1 reads back null, while 15 reads back 15 and any
        /// other value, including 0, is kept unchanged.
        /// </summary>
        public int? Reminder { get => _reminder; set => _reminder = (value == -1) ? null : value; }
        public OnlineMeetingRequest OnlineMeeting { get; set; }
        public string ClientId { get; set; }
    }

    /// <summary>
    /// Uses public fields rather than properties. Newtonsoft.Json still serializes them by name.
    /// </summary>
    public class OnlineMeetingRequest
    {
        public string Provider;
        public string ProviderMeetingId;
        public string MeetingId;
    }

    /// <summary>
    /// CreateAppointment and RemoveAppointment both deserialize their response content into this
    /// shape. Lists the server did not send stay null.
    /// </summary>
    public class SuperDiaryAppointmentResponse
    {
        public int Id { get; set; }
        public IList<string> FailedAttendees { get; set; }
        public IList<string> FailedAttachments { get; set; }
        public IList<int> AffectedTodos { get; set; }
    }

    public class SuperdiaryChangeMatterResponse
    {
        private string PreviousMatterId { get; set; }
        private string NewMatterId { get; set; }
    }
    /// <summary>
    /// The lowercase names become the JSON keys unchanged. An instance is sent nested as
    /// CriticalDate inside SuperDiaryTaskRequest.
    /// </summary>
    public class SuperDiaryCriticalDateInfo
    {
        public string id { get; set; }
        public int offset { get; set; }
        public CriticalDateOffsetUnit offsetUnit { get; set; }
    }


    /// <summary>
    /// Sent nested as Document inside SuperDiaryTaskRequest. The lowercase names are the JSON keys.
    /// </summary>
    public class SuperDiaryDocumentInfo
    {
        public string id { get; set; }
        public string precedentId { get; set; }
        public string name { get; set; }
        public string ext { get; set; }
    }

    public class SuperDiaryTaskRequest
    {
        /// <summary>
        /// As with appointments, Assignees and Attachments start as empty lists so they are never
        /// null on a freshly built request.
        /// </summary>
        public SuperDiaryTaskRequest()
        {
            Assignees = new List<EmailAddress>();
            Attachments = new List<Attachment>();
        }
        public string Id { get; set; }
        public IList<EmailAddress> Assignees { get; set; }
        public IList<Attachment> Attachments { get; set; }
        public string Body { get; set; }
        public string MatterId { get; set; }
        public EmailAddress Owner { get; set; }
        /// <summary>
        /// Start, Due, Completed and ReminderDateTime are nullable, so a task can be sent without
        /// any of these times set.
        /// </summary>
        public DateTime? Start { get; set; }
        public DateTime? Due { get; set; }
        public DateTime? Completed { get; set; }
        public string Status { get; set; }
        public Importance Importance { get; set; }
        public string Subject { get; set; }
        public string MatterNo { get; set; }
        public SuperDiaryCriticalDateInfo CriticalDate { get; set; }
        public string Timezone { get; set; }
        public SuperDiaryDocumentInfo Document { get; set; }
        public DateTime? ReminderDateTime { get; set; }
    }

    /// <summary>
    /// CreateTask and RemoveTaskFromMatter deserialize their response content into this shape.
    /// </summary>
    public class SuperDiaryTodoResponse
    {
        public int Id { get; set; }
        public IList<string> FailedAssignees { get; set; }
        public IList<string> FailedAttachments { get; set; }
    }

    public class SuperdiaryExceptionMessage
    {
        public string Message { get; set; }
    }

    /// <summary>
    /// GetSuperdiaryLinkStatus deserializes its response into this shape, reporting whether the
    /// given email is linked.
    /// </summary>
    public class SuperdiaryLinkStatusResponse
    {
        public string Email { get; set; }
        public bool Linked { get; set; }
    }

}
