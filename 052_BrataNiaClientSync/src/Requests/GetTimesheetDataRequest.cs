/*
 * Marker request type with no extra data; handlers recognise it by its type.
 */
namespace BrataNia.Client.Sync.Requests
{
    class GetTimesheetDataRequest : Request
    {
    }
}
