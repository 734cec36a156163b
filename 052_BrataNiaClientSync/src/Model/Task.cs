/*
 * Wraps a task XML element keyed by TaskId, holding its matter, its status and the action named by
 * its Action attribute. MatterId, Status, TaskId and OriginalMatterId are read once in the
 * constructor, while Action and GetKey read the XML each time.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Task:UserData<System.Guid>
    {
        public Task(XElement taskXml) : base(taskXml)
        {
            this.MatterId = XmlHelper.Get<System.Guid>(taskXml, "MatterId");
            this.Status = XmlHelper.Get<string>(taskXml, "Status");
            this.TaskId = XmlHelper.Get<System.Guid>(taskXml, "TaskId");
            // Original_MatterId is optional and yields null when absent.
            this.OriginalMatterId = XmlHelper.GetOptional<Guid?>(taskXml, "Original_MatterId");
        }

        #region Properties

        public TaskAction Action
        {
            get
            {
                string actionText = XmlHelper.GetAttr<string>(Data, "Action");
                // Enum.Parse throws ArgumentException when the attribute text is not a TaskAction
                // member.
                return (TaskAction) System.Enum.Parse(typeof (TaskAction), actionText);
            }
        }

        #endregion

        #region Package

        public override Guid GetKey()
        {
            return XmlHelper.Get<Guid>(Data, "TaskId");
        }

        public System.Guid MatterId { get; private set; }

        public string Status { get; private set; }

        public System.Guid TaskId { get; private set; }

        public Guid? OriginalMatterId { get; private set; }

        #endregion 

        public void RemoveAction()
        {
            var attribute = Data.Attribute("Action");
            // Without an Action attribute, this does nothing.
            attribute?.Remove();
        }

        public string Filename { get; set; }



    }
}
