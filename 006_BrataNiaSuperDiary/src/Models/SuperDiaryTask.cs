/*
 * Models a diary task that is carried in two formats. Newtonsoft.Json attributes set its JSON
 * field names, while FromXml and ToXml map it to and from a Task XML element through the XmlHelper
 * extensions. Nested types for users, critical-date offsets and precedent documents each have
 * their own JSON names and XML mapping, and the task hands its child elements to them. Several XML
 * names differ from the JSON ones, for example Due_Date against due and DeleteCode against
 * deleted.
 */
using Leap.Common.XmlHelper;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace BrataNia.SuperDiary.Models
{
    public class SuperDiaryTask
    {
        /// <summary>
        /// The id is sent in JSON as clientId but is read and written in XML as TaskId.
        /// </summary>
        [JsonProperty("clientId")]
        public Guid TaskId { get; set; }
        [JsonProperty("subject")]
        public string Subject { get; set; }

        [JsonProperty("body")]
        public string Body { get; set; }

        [JsonProperty("completed")]
        public DateTime? CompletedDate { get; set; }

        [JsonProperty("start")]
        public DateTime? StartDate { get; set; }

        [JsonProperty("due")]
        public DateTime? DueDate { get; set; }

        [JsonProperty("status")]
        public string Status { get; set; }

        [JsonProperty("matterId")]
        public Guid MatterId { get; set; }

        [JsonProperty("matterNo")]
        public string MatterNo { get; set; }

        [JsonProperty("importance")]
        public int Importance { get; set; }

        [JsonProperty("timezone")]
        public string Timezone { get; set; }
        [JsonProperty("reminderDateTime")]
        public DateTime? ReminderDateTime { get; set; }

        [JsonProperty("assignees")]
        public List<User> Assignees { get; set; }


        [JsonProperty("attachments")]
        public List<SuperDiaryAttachment> Attachments { get; set; }

        [JsonProperty("owner")]
        public User Owner { get; set; }

        [JsonProperty("criticalDate")]
        public CriticalDateOffset CriticalDate { get; set; }

        [JsonProperty("document")]
        public TaskPrecedent Document { get; set; }

        [JsonProperty("deleted")]
        public bool Deleted { get; set; }

        /// <summary>
        /// Reads the same element names that ToXml writes, including the underscored date names and
        /// the integer DeleteCode.
        /// </summary>
        public void FromXml(XElement taskXml)
        {
            TaskId = taskXml.Get<Guid>("TaskId");
            Subject = taskXml.Get<string>("Subject");
            Body = taskXml.Get<string>("Body");
            CompletedDate = taskXml.GetOptional<DateTime?>("Completed_Date");
            StartDate = taskXml.GetOptional<DateTime?>("Start_Date");
            DueDate = taskXml.GetOptional<DateTime?>("Due_Date");
            Status = taskXml.Get<string>("Status");
            MatterId = taskXml.Get<Guid>("MatterId");
            MatterNo = taskXml.GetOptional<string>("MatterNo");
            Importance = taskXml.GetOptional<int>("Importance");
            Timezone = taskXml.Get<string>("Timezone");
            ReminderDateTime = taskXml.GetOptional<DateTime?>("ReminderDateTime");
            // Each Assignee child under Assignees becomes a nested User through ToObject, and the
            // results are collected into a new list; attachments follow the same pattern.
            Assignees = taskXml.FindMany("Assignees/Assignee").Select(a => a.ToObject<User>()).ToList();
            Attachments = taskXml.FindMany("Attachments/Attachment").Select(a => a.ToObject<SuperDiaryAttachment>()).ToList();
            Owner = taskXml.Find("Owner").ToObject<User>();
            CriticalDate = taskXml.Find("CriticalDate").ToObject<CriticalDateOffset>();
            Document = taskXml.Find("Document").ToObject<TaskPrecedent>();
            // Any nonzero DeleteCode marks the task deleted, so a code of 2 gives true and 0 gives
            // false.
            Deleted = taskXml.Get<int>("DeleteCode") != 0;
        }


        /// <summary>
        /// Builds the Task element with its children in a fixed order. Null scalar values still
        /// produce their elements, left empty, because XElement accepts null content: a null
        /// DueDate gives an empty Due_Date element, and null Assignees give an empty Assignees
        /// element.
        /// </summary>
        public virtual XElement ToXml()
        {

            // Owner, CriticalDate and Document go through null-conditional calls, so a null value
            // passes null content, which XElement skips, and that child is left out entirely.
            // Deleted is written as DeleteCode 1 or 0 through Convert.ToInt32.
            return new XElement("Task",
                new XElement("TaskId", TaskId),
                new XElement("Subject", Subject),
                new XElement("Body", Body),
                new XElement("Completed_Date", CompletedDate),
                new XElement("Start_Date", StartDate),
                new XElement("Due_Date", DueDate),
                new XElement("Status", Status),
                new XElement("MatterId", MatterId),
                new XElement("MatterNo", MatterNo),
                new XElement("Importance", Importance),
                new XElement("Timezone", Timezone),
                new XElement("ReminderDateTime", ReminderDateTime),
                new XElement("Assignees", Assignees?.Select(a => a.ToXml("Assignee"))),
                new XElement("Attachments", Attachments?.Select(a => a.ToXml("Attachment"))),
                Owner?.ToXml("Owner"),
                CriticalDate?.ToXml("CriticalDate"),
                Document?.ToXml("Document"),
                new XElement("DeleteCode", Convert.ToInt32(Deleted))
           );
        }


        /// <summary>
        /// Used for both assignees and the owner: it adds an optional to-do id to the shared user
        /// fields, and that JSON key is dropped when the id is null.
        /// </summary>
        public class User: SuperDiaryUser
        {
            [JsonProperty("todoGuid", NullValueHandling = NullValueHandling.Ignore)]
            public Guid? TodoGuid { get; set; }

            public override void FromXml(XElement xml)
            {
                base.FromXml(xml);
                TodoGuid = xml.GetOptional<Guid?>("Todo_Guid");
            }

            public override XElement ToXml(string rootName)
            {
                var element = base.ToXml(rootName);
                element.Add(new XElement("Todo_Guid", TodoGuid));
                return element;
            }
        }

  
        /// <summary>
        /// Holds a critical-date id together with an integer offset and an integer unit code. All
        /// three are read and written as plain child elements.
        /// </summary>
        public class CriticalDateOffset : IXmlSerializable
        {
            [JsonProperty("id")]
            public string Id { get; set; }
            [JsonProperty("offset")]
            public int Offset { get; set; }
            [JsonProperty("offsetUnit")]
            public int OffsetUnit { get; set; }

            public void FromXml(XElement xml)
            {
                Id = xml.Get<string>("Id");
                Offset = xml.Get<int>("Offset");
                OffsetUnit = xml.Get<int>("OffsetUnit");
            }

            /// <summary>
            /// rootName defaults to CriticalDate, the same name the task passes.
            /// </summary>
            public XElement ToXml(string rootName = "CriticalDate")
            {
                return new XElement(rootName,
                    new XElement("Id", Id),
                    new XElement("Offset", Offset),
                    new XElement("OffsetUnit", OffsetUnit)
                    );
            }
        }

        /// <summary>
        /// Describes the document linked to a task. Only Id is read with GetOptional; PrecedentId,
        /// Name and Ext go through Get.
        /// </summary>
        public class TaskPrecedent : IXmlSerializable
        {
            [JsonProperty("id")]
            public Guid? Id { get; set; }
            /// <summary>
            /// This JSON key is all lowercase, unlike the camel-case keys used elsewhere in these
            /// models.
            /// </summary>
            [JsonProperty("precedentid")]
            public string PrecedentId { get; set; }
            [JsonProperty("name")]
            public string Name { get; set; }
            [JsonProperty("ext")]
            public string Ext { get; set; }

            public void FromXml(XElement xml)
            {
                Id = xml.GetOptional<Guid?>("Id");
                PrecedentId = xml.Get<string>("PrecedentId");
                Name = xml.Get<string>("Name");
                Ext = xml.Get<string>("Ext");
            }

            /// <summary>
            /// Defaults to Document, which matches the element name the task uses.
            /// </summary>
            public XElement ToXml(string rootName = "Document")
            {
                return new XElement(rootName,
                    new XElement("Id", Id),
                    new XElement("PrecedentId", PrecedentId),
                    new XElement("Name", Name),
                    new XElement("Ext", Ext)
                    );
            }
        }
    }
}
