/*
 * Gives a providers element the LeapData base, adding no members.
 */
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class ProviderList : LeapData
    {
        public ProviderList(XElement providersXml)
            : base(providersXml)
        {
        }
    }
}
