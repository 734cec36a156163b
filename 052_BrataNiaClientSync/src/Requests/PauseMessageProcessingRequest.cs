/*
 * Request with no extra data; its handler matches it by the header action PauseMessageProcessing.
 */
namespace BrataNia.Client.Sync.Requests
{
    internal class PauseMessageProcessingRequest : Request
    {
        public PauseMessageProcessingRequest()
        {
        }
    }
}
