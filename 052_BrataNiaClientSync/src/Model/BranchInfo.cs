/*
 * Wraps one branch element and reads BranchId as a Guid from its BranchId child on each access.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Model
{
    public class BranchInfo : LeapData
    {
        public BranchInfo(XElement branchXml) : base(branchXml)
        {
           
        }

        public Guid BranchId => Data.Get<Guid>("BranchId");
    }
}
