using System.Xml.Linq;

namespace ElriZa.Robin.MultiplePrint
{
    /// <summary>
    /// Multiple print output.
    /// </summary>
    public class MultiplePrintOutput
    {
        /// <summary>
        /// Gets or sets the multiple print XML.
        /// </summary>
        /// <value>
        /// The multiple print XML.
        /// </value>
        public XElement MultiplePrintXML { get; set; }
        /// <summary>
        /// Gets or sets the multiple selected cards.
        /// </summary>
        /// <value>
        /// The multiple selected cards.
        /// </value>
        public string MultipleSelectedCards { get; set; }
    }
}
