using System.Xml.Linq;
using Newtonsoft.Json;

namespace LEAPMessenger
{
    /// <summary>
    /// Represents a base message with an action and matter ID.
    /// </summary>
    public class BaseMessage
    {
        /// <summary>
        /// Gets or sets the LEAP action to be performed
        /// </summary>
        [JsonProperty("action")]
        public string Action { get; set; }

        /// <summary>
        /// Gets or sets the matter ID to be opened in LEAP.  This is a value from the Matters List "ID" column 
        /// i.e. from the left hand most column in the Matters List.
        /// </summary>
        [JsonProperty("matterId")]
        public string MatterId { get; set; }

        /// <summary>
        /// Converts the message to an XML element to be sent to LEAP - each message should implement this method.
        /// </summary>
        /// <returns>An XElement representing the message.</returns>
        public virtual XElement ToXml()
        {
            // The root element name and child element names form the contract with LEAP; derived
            // messages append children to this element, so renaming it breaks every message type.
            XElement xml = new XElement("LEAP_Data");
            xml.Add(new XElement("Action", Action));
            xml.Add(new XElement("MatterId", MatterId));
            return xml;
        }
    }
}
