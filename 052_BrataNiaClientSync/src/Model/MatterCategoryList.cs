/*
 * Holds a matter category list's XML as-is, with no key or accessors.
 */
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class MatterCategoryList : LeapData
    {
        public MatterCategoryList(XElement matterCategoryListXml) : base(matterCategoryListXml)
        {
        }
    }
}
