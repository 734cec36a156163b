using Newtonsoft.Json;
using BrataNia.SuperDiary.Models;
using System.Collections.Generic;

namespace BrataNia.SuperDiary
{
    /// <summary>
    /// Events of one matter as returned by the events query, split into appointments and to-dos.
    /// </summary>
    public class SuperDiaryAppointmentsAndTasks
    {
        [JsonProperty("appointments")]
        public List<SuperDiaryAppointmentFull> Appointments { get; set; }

        [JsonProperty("todos")]
        public List<SuperDiaryTaskFull> Tasks { get; set; }
    }
}
