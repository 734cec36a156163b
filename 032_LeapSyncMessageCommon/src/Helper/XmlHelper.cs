using System.Collections.Generic;
using System.Xml.Linq;
using Leap.Common.XmlHelper;

namespace Leap.SyncMessage.Common.Helper
{
    /// <summary>
    /// XML reads of the message requests, handed on to Leap.Common.XmlHelper.
    /// </summary>
    public static class XmlHelper
    {
        /// <summary>
        /// True when the record XML marks itself new (IsNew attribute or element set to true).
        /// </summary>
        public static bool IsNew(XElement xml)
        {
            return xml.GetAttrOptional<bool?>("IsNew") ?? xml.GetOptional<bool?>("IsNew") ?? false;
        }

        public static IEnumerable<XElement> FindMany(XElement xml, string elementXpath) => xml.FindMany(elementXpath);

        public static T GetAttr<T>(XElement xml, string attributeName) => xml.GetAttr<T>(attributeName);
    }
}
