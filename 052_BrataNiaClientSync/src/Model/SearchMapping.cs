/*
 * Wraps a search mapping element, adding no members.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class SearchMapping : LeapData
    {
        public SearchMapping(XElement searchMappingXml) : base(searchMappingXml)
        {
        }
    }
}
