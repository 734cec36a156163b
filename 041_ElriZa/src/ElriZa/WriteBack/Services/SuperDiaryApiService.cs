/*
 * Saves one critical date of a matter to the SuperDiary API with a single authenticated PUT, sent
 * through RestSharp to a base URL taken from configuration.
 */
using ElriZa.Core.Config;
using ElriZa.Core.Services;
using ElriZa.WriteBack.DTOs;
using DocumentBuilder.Services.Contracts;
using ElriZa.Core.DTOs;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Net;
using System.Threading.Tasks;

namespace ElriZa.WriteBack.Services
{
    public class SuperDiaryApiService : ISuperDiaryApiService
    {
        /// <summary>
        /// Supplies the SuperDiaryApi base URL, which is read again on every call.
        /// </summary>
        private IOptions<ApiSettings> _apiSettings;

        public SuperDiaryApiService(IOptions<ApiSettings> apiSettings)
        {
            _apiSettings = apiSettings;
        }

        public async Task SaveCriticalDate(Core.Models.IUserInfo userInfo, SaveCriticalDateRequest saveCriticalDateRequest)
        {
            try
            {
                var baseUrl = _apiSettings.Value.SuperDiaryApi;
                // Both ids go into the path, for example matters/M1/criticaldates/C7, so the PUT
                // targets that one critical date.
                var resource = $"matters/{saveCriticalDateRequest.MatterId}/criticaldates/{saveCriticalDateRequest.CriticalDateId}";
                var restClient = new RestClient(baseUrl);
                var request = new RestRequest(resource, Method.Put);
                // The caller's access token is forwarded as the Bearer token.
                request.AddHeader("Authorization", "Bearer " + userInfo.AccessToken);
                // The object's ToString output is sent as the body with a JSON content type, so it
                // must render as JSON text.
                request.AddStringBody(saveCriticalDateRequest.CriticalDateObject.ToString(), ContentType.Json);
                // A response that is not successful raises an error here, so the caller
                // does not assume the critical date was saved.
                var response = await restClient.ExecuteAsync(request);
                if (!response.IsSuccessful)
                {
                    // The status code is cast to its number for the message, and any transport
                    // error RestSharp recorded becomes the inner exception.
                    throw new InvalidOperationException($"Saving the critical date failed with status {(int)response.StatusCode}.", response.ErrorException);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
