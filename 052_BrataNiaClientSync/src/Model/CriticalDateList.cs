/*
 * Wraps a critical dates XML element in LeapData, adding no members.
 */
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class CriticalDateList : LeapData
    {
        public CriticalDateList (XElement criticalDatesXml) : base (criticalDatesXml)
        {
            
        }
    }
}
