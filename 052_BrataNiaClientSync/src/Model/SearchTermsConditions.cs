/*
 * Wraps a search terms and conditions element, adding nothing to LeapData.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class SearchTermsConditions : LeapData
    {
        public SearchTermsConditions(XElement termsCondXml) : base(termsCondXml)
        {
        }
    }
}
