/*
 * Wraps a list of Branch elements, looks up or replaces a branch by its BranchId child, and saves
 * the list to a file.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Model
{
    public class BranchList : LeapData
    {
        public BranchList(XElement branchListXml) : base(branchListXml) { }

        public BranchInfo GetBranchInfo(Guid branchId)
        {
            // Throws instead of returning null when no Branch child has a matching BranchId.
            var branchData = Data.Find($"Branch[BranchId='{branchId}']");
            if (branchData == null)
            {
                throw new InvalidOperationException("cannot find branch with ID : " + branchId);
            }
            return new BranchInfo(branchData);
        }

        public void AddOrUpdate(BranchInfo branch)
        {
            // Removing the match first keeps one element per BranchId; the new element is added at
            // the end.
            var existingBranch = Data.Find($"Branch[BranchId='{branch.BranchId}']");
            existingBranch?.Remove();
            Data.Add(branch.Data);
        }

        public bool Save(string file)
        {
            Data.SetAttr(Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            // Returns the ExclusiveSave result after the timestamp attribute is set.
            return XmlFile.ExclusiveSave(Data, file);
        }
    }
}
