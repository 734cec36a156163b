using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// One staff role of a matter (Credit, Responsible, Acting, Assisting) and whether that staff
    /// member may open the matter.
    /// </summary>
    public class MatterAclStaff
    {
        public string StaffId { get; set; }
        public bool AllowAccess { get; set; }
    }

    /// <summary>
    /// The access list of one matter as the server sends it:
    /// &lt;Matter Id=".."&gt;&lt;Credit StaffId=".." AllowAccess="true"/&gt;..&lt;ACL Enabled="true"&gt;&lt;Id&gt;..&lt;/Id&gt;&lt;/ACL&gt;&lt;/Matter&gt;.
    /// A role that is missing stays null.
    /// </summary>
    public class MatterAcl
    {
        public MatterAcl(XElement matterXml)
        {
            MatterId = XmlHelper.GetAttr<Guid>(matterXml, "Id");
            Credit = ReadRole(matterXml, "Credit");
            Responsible = ReadRole(matterXml, "Responsible");
            Acting = ReadRole(matterXml, "Acting");
            Assisting = ReadRole(matterXml, "Assisting");
            var acl = matterXml.Element("ACL");
            AclEnabled = acl != null && string.Equals((string)acl.Attribute("Enabled"), "true", StringComparison.OrdinalIgnoreCase);
            AllowedStaffIds = acl == null ? new List<string>() : acl.Elements("Id").Select(e => e.Value).ToList();
        }

        public Guid MatterId { get; }
        public MatterAclStaff Credit { get; }
        public MatterAclStaff Responsible { get; }
        public MatterAclStaff Acting { get; }
        public MatterAclStaff Assisting { get; }
        public bool AclEnabled { get; }
        public List<string> AllowedStaffIds { get; }

        private static MatterAclStaff ReadRole(XElement matterXml, string role)
        {
            var element = matterXml.Element(role);
            if (element == null)
            {
                return null;
            }
            return new MatterAclStaff
            {
                StaffId = (string)element.Attribute("StaffId"),
                AllowAccess = string.Equals((string)element.Attribute("AllowAccess"), "true", StringComparison.OrdinalIgnoreCase)
            };
        }
    }

    /// <summary>
    /// The body of an UpdateMattersAcl message: one Matter element per matter.
    /// </summary>
    public class MatterAclUpdates
    {
        public MatterAclUpdates(XElement updatesXml)
        {
            MatterAclList = updatesXml.Elements("Matter").Select(m => new MatterAcl(m)).ToList();
        }

        public List<MatterAcl> MatterAclList { get; }
    }

    /// <summary>
    /// The body of a MatterStatusUpdates message: &lt;MatterStatusUpdates&gt;&lt;Matter id=".." status=".."/&gt;..
    /// </summary>
    public class MatterStatusUpdates
    {
        public MatterStatusUpdates(XElement updatesXml)
        {
            MatterStatusList = updatesXml.Elements("Matter")
                .Select(m => new Leap.SyncMessage.Common.Requests.MatterStatus
                {
                    MatterId = XmlHelper.GetAttr<Guid>(m, "id"),
                    Status = (string)m.Attribute("status")
                }).ToList();
        }

        public List<Leap.SyncMessage.Common.Requests.MatterStatus> MatterStatusList { get; }
    }
}
