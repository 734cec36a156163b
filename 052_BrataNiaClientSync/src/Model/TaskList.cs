/*
 * Holds the tasks of one matter inside one XML element; the matter is named by the matterId
 * attribute.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class TaskList : BaseData<XElement>
    {
        public TaskList(XElement tasksXml) : base(tasksXml)
        {

        }


        public Guid MatterId => XmlHelper.GetAttr<Guid>(base.Data, "matterId");

        public TaskList AddOrUpdate(Task task)
        {
            // Any task with the same TaskId is removed first, so the list holds one element per
            // task.
            var existingEntry = XmlHelper.Find(Data, $"Task[TaskId='{task.TaskId}']");
            existingEntry?.Remove();

            // The Action attribute is stripped from the incoming task's own element before it is
            // added, so stored tasks carry no action, and the caller's Task loses it too. The
            // method returns this for chaining.
            var actionAttribute = task.Data.Attributes("Action").FirstOrDefault();
            actionAttribute?.Remove();

            Data.Add(task.Data);
            return this;

        }

        public TaskList Remove(Task task)
        {
            var existingEntry = XmlHelper.Find(Data, $"Task[TaskId='{task.TaskId}']");
            existingEntry?.Remove();

            return this;
        }
    }
}
