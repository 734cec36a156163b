using System.Xml.Linq;
using Newtonsoft.Json;

namespace LEAPMessenger
{
    /// <summary>
    /// Represents a message to initiate a call in LEAP.  This message is used to send information about the call
    /// to LEAP so that the call can be registered against the provided matter.
    /// </summary>
    public class CallMessage : BaseMessage
    {
        [JsonProperty("name")]
        public string Name { get; set; } // Not implemented

        [JsonProperty("phoneNumber")]
        public string PhoneNumber { get; set; } // Phone number of the person you are calling

        /// <summary>
        /// Adds PhoneNumber after Action and MatterId so LEAP can register the call against the
        /// matter; Name is deserialized but not written.
        /// </summary>
        public override XElement ToXml()
        {
            XElement xml = base.ToXml();
            xml.Add(new XElement("PhoneNumber", PhoneNumber));
            return xml;
        }
    }
}
