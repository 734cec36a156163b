/*
 * Options type for the diary client; it adds nothing to the base options.
 */
using Leap.Common.ApiClient;

namespace BrataNia.SuperDiary
{
    public class SuperDiaryClientOptions : ApiClientOptions
    {
    }
}
