/*
 * Gives a precedent change history element the LeapData base, adding no members.
 */
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class PrecedentChangeHistory : LeapData
    {
        public PrecedentChangeHistory(XElement historyXml)
            : base(historyXml)
        { }
    }
}
