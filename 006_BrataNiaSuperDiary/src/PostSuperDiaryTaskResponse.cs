/*
 * Holds the server's reply to posting a to-do: its numeric id and the Guids of assignees and
 * attachments reported as failed.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BrataNia.SuperDiary
{
    public class PostSuperDiaryTaskResponse
    {
        [JsonProperty("id")]
        public int SuperDiaryTaskId { get; set; }

        [JsonProperty("failedAssignees")]
        public List<Guid> FailedAssignees { get; set; }

        [JsonProperty("failedAttachments")]
        public List<Guid> FailedAttachments { get; set; }
    }
}
