/*
 * Wraps an accounting preferences XML element in BaseData, adding no members.
 */
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class AccountingPreferences : BaseData<XElement>
    {
        public AccountingPreferences(XElement acctPrefsXml) : base(acctPrefsXml)
        {

        }
    }
}
