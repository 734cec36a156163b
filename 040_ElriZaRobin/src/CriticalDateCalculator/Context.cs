/*
 * Holds the critical-date XML, the saved XML and the server location that the calculator shares
 * through IContext.
 */
using System.Collections.Generic;
using System.Xml.Linq;

namespace ElriZa.Robin.CriticalDateCalculator
{
    public class Context : IContext
    {
        public List<XElement> CriticalDatesXML { get; set; }

        public XElement SavedXML { get; set; }

        public ServerLocation ServerLocation { get; set; }
    }
}
