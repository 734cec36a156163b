/*
 * Wraps a search default location element and adds nothing to LeapData.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class SearchDefaultLocation : LeapData
    {
        public SearchDefaultLocation(XElement searchDefaultLocationXml) : base(searchDefaultLocationXml)
        {
        }
    }
}
