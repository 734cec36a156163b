/*
 * Base class for diary users that holds an address, a name, staff and user ids and a sent flag.
 * Newtonsoft.Json attributes set its JSON names, and its virtual XML mapping lets subclasses call
 * the base and then add their own elements.
 */
using Leap.Common.XmlHelper;
using Newtonsoft.Json;
using System;
using System.Xml.Linq;

namespace BrataNia.SuperDiary.Models
{
    public abstract class SuperDiaryUser: IXmlSerializable
    {
        [JsonProperty("address")]
        public string Address { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// A null StaffId is left out of JSON, while a null UserId is still written as null.
        /// </summary>
        [JsonProperty("staffId", NullValueHandling = NullValueHandling.Ignore)]
        public Guid? StaffId { get; set; }

        [JsonProperty("userId")]
        public Guid? UserId { get; set; }

        [JsonProperty("sent")]
        public bool Sent { get; set; }

        public virtual void FromXml(XElement xml)
        {
            Address = xml.Get<string>("Address");
            Name = xml.Get<string>("Name");
            StaffId = xml.GetOptional<Guid?>("StaffId");
            UserId = xml.GetOptional<Guid?>("UserId");
            Sent = xml.GetOptional<bool>("Sent");
        }

        /// <summary>
        /// Sent is written as true or false, and null ids give empty elements.
        /// </summary>
        public virtual XElement ToXml(string rootName)
        {
            return new XElement(rootName,
                new XElement("Address", Address),
                new XElement("Name", Name),
                new XElement("StaffId", StaffId),
                new XElement("UserId", UserId),
                new XElement("Sent", Sent)
                );
        }
    }
}
