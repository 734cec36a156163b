/*
 * Wraps layout XML keyed by its LayoutId element, and GetLayoutId is simply another name for
 * GetKey.
 */
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Layout : KeyedLeapData<string>
    {
        public Layout(XElement layoutXml) : base(layoutXml)
        {
        }

        public string GetLayoutId()
        {
            return GetKey();
        }


        public override string GetKey()
        {
            return Data.Get<string>("LayoutId");

        }
    }

}
