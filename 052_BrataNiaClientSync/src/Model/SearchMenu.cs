/*
 * Wraps a search menu element, adding no members.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class SearchMenu : LeapData
    {
        public SearchMenu(XElement searchMenuXml) : base(searchMenuXml)
        {
        }
    }
}
