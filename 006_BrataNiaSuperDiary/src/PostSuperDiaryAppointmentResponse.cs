/*
 * Holds the server's reply to posting an appointment: the numeric id, the attendee and attachment
 * Guids reported as failed, and the ids of to-dos reported as affected.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BrataNia.SuperDiary
{
    public class PostSuperDiaryAppointmentResponse
    {
        [JsonProperty("id")]
        public int SuperDiaryAppointmentId { get; set; }

        [JsonProperty("failedAttendees")]
        public List<Guid> FailedAttendees { get; set; }

        [JsonProperty("failedAttachments")]
        public List<Guid> FailedAttachments { get; set; }

        [JsonProperty("affectedTodos")]
        public List<int> AffectedToDos { get; set; }
    }
}
