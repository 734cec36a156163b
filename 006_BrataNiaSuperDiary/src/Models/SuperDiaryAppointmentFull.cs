/*
 * Extends the base appointment with the server's numeric id and two flags, read from the JSON keys
 * "id", "isLegacy" and "isConfirmable", and adds them to the base XML.
 */
using Newtonsoft.Json;

namespace BrataNia.SuperDiary.Models
{
    public class SuperDiaryAppointmentFull : SuperDiaryAppointment
    {
        [JsonProperty("id")]
        public int SuperDiaryAppointmentId { get; set; }

        [JsonProperty("isLegacy")]
        public bool IsLegacy { get; set; }

        [JsonProperty("isConfirmable")]
        public bool IsConfirmable { get; set; }

        public override System.Xml.Linq.XElement ToXml()
        {
            // The three children go after whatever the base element already holds; for example, an
            // id of 42 yields a SuperDiaryAppointmentId element with text 42.
            var xElement = base.ToXml();
            xElement.Add(new System.Xml.Linq.XElement(
                "SuperDiaryAppointmentId",
                SuperDiaryAppointmentId));
            xElement.Add(new System.Xml.Linq.XElement(
                "IsLegacy",
                IsLegacy));
            xElement.Add(new System.Xml.Linq.XElement(
                "IsConfirmable",
                IsConfirmable));

            return xElement;
        }
    }
}
