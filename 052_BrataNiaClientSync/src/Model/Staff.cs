/*
 * Wraps one staff record keyed by the Guid in its StaffId child, which StaffId rereads through
 * GetKey on each access.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Staff : KeyedLeapData<Guid>
    {
        public Staff(XElement staffXml)
            : base(staffXml)
        { }

        public override Guid GetKey()
        {
            return XmlHelper.Get<Guid>(Data, "StaffId");
        }

        public Guid StaffId => GetKey();
    }
}
