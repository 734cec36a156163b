using System.Text;
using System.Web.Script.Serialization;

namespace RenteFen.Client.IPC.Message
{
    /// <summary>
    /// One message from the sync service to the front view: a type code (IpcMessageType) and a
    /// body carried as JSON text, sent as UTF-8 JSON bytes.
    /// </summary>
    public class IpcMessage
    {
        public IpcMessage()
        {
        }

        public IpcMessage(int messageType, object messageBody)
        {
            MessageType = messageType;
            MessageBody = new JavaScriptSerializer().Serialize(messageBody);
        }

        public int MessageType { get; set; }

        public string MessageBody { get; set; }

        public T GetMessageBodyAs<T>()
        {
            return new JavaScriptSerializer().Deserialize<T>(MessageBody);
        }

        public byte[] ToJsonBytes()
        {
            return Encoding.UTF8.GetBytes(new JavaScriptSerializer().Serialize(this));
        }
    }
}
