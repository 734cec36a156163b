/*
 * Wraps firm precedent version XML keyed by FirmId, which is read as a long from an attribute on
 * the root element rather than from a child element.
 */
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class FirmPrecedentVersions : UserData<long>
    {
        public FirmPrecedentVersions(XElement data) : base(data)
        {
            
        }

        public long FirmId
        {
            get { return GetKey(); }
        }

        public override long GetKey()
        {
            return Data.GetAttr<long>("FirmId");
        }
    }
}
