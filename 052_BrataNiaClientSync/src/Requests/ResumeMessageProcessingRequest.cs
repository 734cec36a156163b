/*
 * Request with no extra data; its handler matches it by the header action ResumeMessageProcessing.
 */
namespace BrataNia.Client.Sync.Requests
{
    internal class ResumeMessageProcessingRequest : Request
    {
        public ResumeMessageProcessingRequest()
        {
        }
    }
}
