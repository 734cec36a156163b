/*
 * Handles TaskList messages by parsing a UserDefinedTaskList from the message XML and saving it
 * with the flag true. When no repository is passed, the repository is resolved from the
 * ObjectBuilderFactory builder.
 */
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    public class UpdateDefinedTaskListMessageHandler : IMessageHandler
    {
        private readonly ITaskTemplateRepository _repo;
        public UpdateDefinedTaskListMessageHandler():
            this(null)
        {
        }

        public UpdateDefinedTaskListMessageHandler(ITaskTemplateRepository repo)
        {
            _repo = repo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ITaskTemplateRepository>();
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.TaskList;
        }

        /// <summary>
        /// There is no null or message-type check and no catch here, so parse or save errors
        /// propagate to the caller.
        /// </summary>
        public void Handle(Message message)
        {
            var taskListXml = XElement.Parse(message.MessageXml);
            var taskList = new UserDefinedTaskList(taskListXml);
            _repo.Save(taskList, true);
        }
    }
}
