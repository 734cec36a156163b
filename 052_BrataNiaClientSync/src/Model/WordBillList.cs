using BrataNia.Common.Xml;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// Wraps a Word bill list XML element with no members beyond LeapData.
    /// </summary>
    public class WordBillList : LeapData
    {
        public WordBillList(XElement wordBillXml) : base(wordBillXml)
        {
        }
    }
}
