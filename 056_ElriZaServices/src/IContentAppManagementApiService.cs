/*
 * Lists content apps, optionally including archived ones, synchronously, and fetches one app's XML
 * by id asynchronously.
 */
using Newtonsoft.Json.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public interface IContentAppManagementApiService
    {
        JArray GetContentAppsList(string accessToken, bool showArchived);
        Task<string> GetContentAppXml(string accessToken, string id);
    }
}
