/*
 * Two handlers forward upload notifications to the view. One reads the message body as a document
 * record, the other as a document binary, and each passes the result to the matching view method.
 * Any exception from reading the body or from the view is logged by the base class and not
 * rethrown, so the dispatcher goes on with its loop.
 */
using RenteFen.Client.FrontView.Util;
using RenteFen.Client.FrontView.Views;
using RenteFen.Client.IPC.Message;

namespace RenteFen.Client.FrontView.Message
{
    class DocumentRecordUploadNotificationHandler : IpcMessageHandler
    {
        public override bool CanHandle(IpcMessage message)
        {
            return message.MessageType == IpcMessageType.DocumentUploaded;
        }

        protected override void HandleMessage(IpcMessage message, INotificationIconView view)
        {
            var documentRecord = message.GetMessageBodyAs<BrataNia.Client.Sync.Model.DocumentRecord>();
            view.UploadDocumentRecord(documentRecord);
        }
    }

    class DocumentBinaryUploadNotificationHandler : IpcMessageHandler
    {
        public override bool CanHandle(IpcMessage message)
        {
            return message.MessageType == IpcMessageType.DocumentBinaryUploaded;
        }

        protected override void HandleMessage(IpcMessage message, INotificationIconView view)
        {
            var documentBinary = message.GetMessageBodyAs<BrataNia.Client.Sync.Model.DocumentBinary>();
            view.UploadDocumentBinary(documentBinary);
        }
    }
}
