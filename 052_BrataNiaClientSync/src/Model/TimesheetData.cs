/*
 * Wraps timesheet XML and exposes its AccPrefs, AccTaskCodeFees and AccTaxCodes child sections
 * through XmlHelper.Find, searching Data on every call rather than caching.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class TimesheetData : BaseData<XElement>
    {
        public TimesheetData(XElement data) : base(data)
        {
        }

        public XElement GetAccountingPreferences()
        {
            return XmlHelper.Find(Data, "AccPrefs");
        }

        public XElement GetAccountingTaskCodeFees()
        {
            return XmlHelper.Find(Data, "AccTaskCodeFees");
        }

        public XElement GetAccountingTaxCodes()
        {
            return XmlHelper.Find(Data, "AccTaxCodes");
        }
    }
}
