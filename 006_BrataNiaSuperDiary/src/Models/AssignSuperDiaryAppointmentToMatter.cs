/*
 * Carries a request that links an appointment to a matter, readable from JSON or from XML. The
 * appointment is identified by its Guid and an optional iCal UID, and the matter by its Guid and
 * number.
 */
using System;
using Leap.Common.XmlHelper;
using Newtonsoft.Json;
using System.Xml.Linq;


namespace BrataNia.SuperDiary.Models
{
    public class AssignSuperDiaryAppointmentToMatter
    {
        [JsonProperty("appointmentGuid")]
        public Guid AppointmentId { get; set; }
        [JsonProperty("iCalUid")]
        public string ICalUid { get; set; }
        [JsonProperty("matterId")]
        public Guid MatterId { get; set; }
        [JsonProperty("matterNo")]
        public string MatterNo { get; set; }

        /// <summary>
        /// Both Guids are read with Get, while the matter number and iCal UID use GetOptional.
        /// </summary>
        public void FromXml(XElement appointmentXml)
        {
            AppointmentId = appointmentXml.Get<Guid>("AppointmentId");
            MatterId = appointmentXml.Get<Guid>("MatterId");
            MatterNo = appointmentXml.GetOptional<string>("MatterNo");
            ICalUid = appointmentXml.GetOptional<string>("ICalUid");

        }
    }
}
