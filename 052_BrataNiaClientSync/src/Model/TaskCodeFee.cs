/*
 * Wraps one task code fee element and parses TaskCodeId as a Guid from its TaskCodeId child on
 * each read.
 */
using BrataNia.Common.Xml;
using System;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class TaskCodeFee : BaseData<XElement>
    {
        public TaskCodeFee(XElement taskCodeFeeXml) : base (taskCodeFeeXml) {

        }

        public Guid TaskCodeId
        {
            get { return XmlHelper.Get<Guid>(Data, "TaskCodeId"); }
        }
    }
}
