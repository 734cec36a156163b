/*
 * Request type with no extra data; its handler selects it by the header action rather than by this
 * type.
 */
namespace BrataNia.Client.Sync.Requests
{
    internal class GetPersonListRequest : Request
    {
        public GetPersonListRequest()
        {
        }
    }
}
