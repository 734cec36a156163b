using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// Wraps users XML with no members beyond LeapData.
    /// </summary>
    public class UserInfo : LeapData
    {
        public UserInfo(XElement usersXml) : base(usersXml)
        {
        }
    }
}
