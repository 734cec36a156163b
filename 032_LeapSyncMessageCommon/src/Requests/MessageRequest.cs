/*
 * Base of every request: subclasses give a relative API path and validation, and CreateRequestUrl
 * puts a slash in front of that path.
 */
namespace Leap.SyncMessage.Common.Requests
{
    public abstract class MessageRequest
    {
        protected abstract string ApiUrl { get; }

        public abstract void Validate();

        public string CreateRequestUrl()
        {
            return "/" + ApiUrl;
        }
    }
}
