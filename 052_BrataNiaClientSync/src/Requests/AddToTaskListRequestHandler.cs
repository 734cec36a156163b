/*
 * Saves the tasks carried by an add-to-list request whose item type is "Task". The repository
 * comes from the constructor or the object builder, and the response manager defaults to
 * FileResponseManager.
 */
using System;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Repositories;
namespace BrataNia.Client.Sync.Requests
{
    class AddToTaskListRequestHandler  : RequestHandler
    {
        private readonly ITaskRepository _taskRepository;

        public AddToTaskListRequestHandler() : this(null, null) { }

        public AddToTaskListRequestHandler(ITaskRepository taskRepository,
                                     IResponseManager responseManager)
        {
            // With a null argument the repository is resolved from the object builder, so the
            // parameterless constructor needs an ITaskRepository registered there.
            _taskRepository = taskRepository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ITaskRepository>();
            ResponseManager = responseManager ?? new FileResponseManager();
        }

        public override bool CanHandle(Request request)
        {
            return request.Header.Action == RequestAction.AddToList && request.RequestItems.ItemType == "Task";
        }

        protected override void HandleRequest(Request request)
        {
            var addToTaskListrequest = (AddToTaskListRequest)request;
            foreach (var task in addToTaskListrequest.TaskList)
            {
                _taskRepository.Save(task);
            }
        }

        protected override IResponseManager ResponseManager { get; }

    }
}
