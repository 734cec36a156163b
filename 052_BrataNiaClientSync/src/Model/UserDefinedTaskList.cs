/*
 * Wraps a user-defined task list's XML, reading TaskListId as a Guid from RecordId and
 * MatterTypeId as a string on each access.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class UserDefinedTaskList : BaseData<XElement>
    {
        public UserDefinedTaskList(XElement taskListXml) : base(taskListXml)
        {
        }

        public Guid TaskListId
        {
            get { return Data.Get<Guid>("RecordId"); }
        }

        public string MatterTypeId
        {
            get { return Data.Get<string>("MatterTypeId"); }
        }
    }
}
