/*
 * Extends SuperDiaryTask with a numeric task id and a legacy flag, which go to JSON as id and
 * isLegacy.
 */
using Newtonsoft.Json;
using Leap.Common.XmlHelper;
using System.Xml.Linq;

namespace BrataNia.SuperDiary.Models
{
    public class SuperDiaryTaskFull : SuperDiaryTask
    {
        [JsonProperty("id")]
        public int SuperDiaryTaskId { get; set; }
        [JsonProperty("isLegacy")]
        public bool IsLegacy { get; set; }

        /// <summary>
        /// Adds the two extra elements after the base task's XML, on the element the base returns.
        /// </summary>
        public override XElement ToXml()
        {
            var x = base.ToXml();
            x.Add(new XElement("SuperDiaryTaskId", SuperDiaryTaskId));
            x.Add(new XElement("IsLegacy", IsLegacy));

            return x;
        }
    }
}
