/*
 * Loads metadata from the API into a LeapTemplate, given a token and region.
 */
using ElriZa.Templates.AppData;

namespace ElriZa.Services
{
    public interface ITemplateDataMetadataService
    {
        void GetMetadataFromApi(LeapTemplate currentTemplate, string token, string region);
    }
}
