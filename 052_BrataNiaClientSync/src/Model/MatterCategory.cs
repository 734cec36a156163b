/*
 * Wraps a matter category's XML keyed by MatterCategoryId, reading Name, ShortName, DeleteCode and
 * OSUnique from the XML on every access.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class MatterCategory : KeyedLeapData<string>
    {
        public MatterCategory(XElement matterCategoryXml) : base(matterCategoryXml)
        {
        }

        public override string GetKey()
        {
            return Data.Get<string>("MatterCategoryId");

        }
        public string Name
        {
            get { return Data.Get<string>("Name"); }
        }

        public string ShortName
        {
            get { return Data.Get<string>("ShortName"); }
        }

        /// <summary>
        /// DeleteCode and OSUnique are converted to int from their elements on each call.
        /// </summary>
        public int DeleteCode
        {
            get { return Data.Get<int>("DeleteCode"); }
        }

        public int OSUnique
        {
            get { return Data.Get<int>("OSUnique"); }
        }
    }
}
