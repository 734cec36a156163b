/*
 * Request type with no members of its own, used to ask for a matter list.
 */
namespace BrataNia.Client.Sync.Requests
{
    internal class GetMatterListRequest
        : BrataNia.Client.Sync.Requests.Request
    {
    }
}
