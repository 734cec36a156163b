using RestSharp;

namespace ElriZa.Services.Utils
{
    public static class RestRequestExtensions
    {
        /// <summary>
        /// A RestSharp client for an API base address.
        /// </summary>
        public static RestClient CreateClient(this string baseUrl)
        {
            return new RestClient(baseUrl);
        }

        /// <summary>
        /// A request for a resource path carrying the bearer token (when given) and a JSON body
        /// (when given); the default headers are added by ApplyDefaultRequestHeaders.
        /// </summary>
        public static RestRequest CreateRequest(this string resource, Method method, string accessToken, string body = null)
        {
            var request = new RestRequest(resource, method);
            if (!string.IsNullOrWhiteSpace(accessToken))
            {
                request.AddHeader("Authorization", "Bearer " + accessToken);
            }
            if (body != null)
            {
                request.AddStringBody(body, DataFormat.Json);
            }
            return request;
        }
    }
}
