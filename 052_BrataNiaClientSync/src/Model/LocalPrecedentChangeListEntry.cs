/*
 * Gives typed views of a local precedent change list entry that read the XML on each access, keyed
 * by BasePrecedentId rather than by RecordId.
 */
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// Holds partial Local Precedent Change Record contents
    /// </summary>
    public class LocalPrecedentChangeListEntry : KeyedLeapData<string>
    {
        public LocalPrecedentChangeListEntry(XElement localPrecedentChangeListEntryXml) : base(localPrecedentChangeListEntryXml)
        {
        }

        /// <summary>
        /// The key comes from an element read with GetOptional, so it need not be present, whereas
        /// RecordId is read with Get.
        /// </summary>
        public override string GetKey()
        {
            return BasePrecedentId;
        }

        public string RecordId
        {
            get { return Data.Get<string>("RecordId"); }
        }

        public string BasePrecedentId
        {
            get { return Data.GetOptional<string>("BasePrecedentId"); }
        }

        public string Created
        {
            get { return Data.GetOptional<string>("Created"); }
        }

        public string UserId
        {
            get { return Data.GetOptional<string>("UserId"); }
        }

        /// <summary>
        /// DeleteCode and Delete come from two separate elements and are read independently;
        /// neither is derived from the other.
        /// </summary>
        public int DeleteCode
        {
            get { return Data.GetOptional<int>("DeleteCode"); }
        }

        public string InstanceGuid
        {
            get { return Data.GetOptional<string>("InstanceGuid"); }
        }

        /// <summary>
        /// Like the properties around it, Name is read from the XML on every access, so changes to
        /// Data are seen immediately.
        /// </summary>
        public string Name
        {
            get { return Data.GetOptional<string>("Name"); }
        }

        public string ParentId
        {
            get { return Data.GetOptional<string>("ParentId"); }
        }

        public int Delete
        {
            get { return Data.GetOptional<int>("Delete"); }
        }

        public string PrecedentCode
        {
            get { return Data.GetOptional<string>("PrecedentCode"); }
        }

        public string PrecedentClass
        {
            get { return Data.GetOptional<string>("PrecedentClass"); }
        }

        /// <summary>
        /// ContainerId, ParentId and MatterTypeId are kept as strings here, with no parsing into
        /// Guid or other types.
        /// </summary>
        public string ContainerId
        {
            get { return Data.GetOptional<string>("ContainerId"); }
        }

        public string MatterTypeId
        {
            get { return Data.GetOptional<string>("MatterTypeId"); }
        }

    }
}
