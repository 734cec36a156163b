/*
 * Declares a request type for custom precedent lists with no members of its own.
 */
namespace BrataNia.Client.Sync.Requests
{
    class GetCustomPrecedentListRequest: Request
    {
        public GetCustomPrecedentListRequest() : base() { }
    }
}
