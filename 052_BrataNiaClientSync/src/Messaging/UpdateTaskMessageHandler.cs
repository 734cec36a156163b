/*
 * Handles UpdateTask messages by parsing the message XML into a Task model and saving it through
 * the task repository, which defaults to the file-based one.
 */
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging
{
    internal class UpdateTaskMessageHandler : AbstractMessageHandler
    {
        private readonly ITaskRepository _repo;

        // just to let ninject to resolve dependency;	
        public UpdateTaskMessageHandler()
            : this(null)
        { }

        public UpdateTaskMessageHandler(ITaskRepository repo)
            : base(MessageType.UpdateTask)
        {
            _repo = repo ?? new FileTaskRepository();
        }

        public override void Handle(Message message)
        {
            // Errors from parsing, model construction or saving are not caught here and reach the
            // caller.
            XElement taskXml = XElement.Parse(message.MessageXml);
            var task = new Task(taskXml);

            _repo.Save(task);
        }
    }
}
