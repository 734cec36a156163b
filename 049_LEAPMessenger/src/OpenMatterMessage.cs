using System.Xml.Linq;
using Newtonsoft.Json;

namespace LEAPMessenger
{
    /// <summary>
    /// Represents a message to open a matter in LEAP.  The matter ID is inherited from the base class.  
    /// </summary>
    public class OpenMatterMessage : BaseMessage
    {
        /// <summary>
        /// NOT YET IMPLEMENTED - Gets or sets the description of the matter.
        /// </summary>
        [JsonProperty("matterDescription")]
        public string MatterDescription { get; set; }

        /// <summary>
        /// Produces exactly the base Action and MatterId elements; MatterDescription is accepted
        /// from the link but never written.
        /// </summary>
        public override XElement ToXml()
        {
            return base.ToXml();
        }
    }
}
