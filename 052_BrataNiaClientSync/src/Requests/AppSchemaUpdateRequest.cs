/*
 * Defines an app-schema update request and its handler. The handler accepts any request whose
 * header action is AppSchemaUpdate, ignoring its items, and responds by asking a
 * LeapAppsSchemaMessageHandler it built itself to download the app schema with a false argument;
 * its response manager is always a new FileResponseManager.
 */
using BrataNia.Client.Sync.Messaging;

namespace BrataNia.Client.Sync.Requests
{
    public class AppSchemaUpdateRequest:Request
    {
        public AppSchemaUpdateRequest()
        {
        }
    }
    class AppSchemaUpdateRequestHandler : RequestHandler
    {
        private readonly LeapAppsSchemaMessageHandler _leapAppsSchemaMessageHandler;

        protected override IResponseManager ResponseManager { get; }
        public AppSchemaUpdateRequestHandler()
        {
            _leapAppsSchemaMessageHandler = new LeapAppsSchemaMessageHandler();
            ResponseManager = new FileResponseManager();
        }

        public override bool CanHandle(Request request)
        {
            return request.Header.Action == RequestAction.AppSchemaUpdate;
        }

        protected override void HandleRequest(Request request)
        {
            _leapAppsSchemaMessageHandler.DownloadAppSchema(false);
        }
    }
}
