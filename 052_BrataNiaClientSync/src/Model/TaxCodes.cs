/*
 * Wraps a tax codes XML element, adding no members.
 */
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class TaxCodes :BaseData<XElement> 
    {
        public TaxCodes (XElement taxCodesXml): base (taxCodesXml) {
        
        }
    }
}
