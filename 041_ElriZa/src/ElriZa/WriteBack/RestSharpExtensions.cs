/*
 * Builds a RestSharp client for a base URL, and requests that carry a bearer token and,
 * optionally, a JSON body.
 */
using RestSharp;

namespace ElriZa.WriteBack
{
    public static class RestSharpExtensions
    {
        public static RestClient CreateClient(string apiUrl)
         => new RestClient(apiUrl);

        public static RestRequest CreateRequest(
            string endpoint,
            Method method,
            string accessToken,
            string body = null)
        {
            var request = new RestRequest(endpoint, method);
            request.AddHeader("Authorization", $"Bearer {accessToken}");

            // Null, empty or whitespace-only bodies are skipped, so the request is sent without
            // content.
            if (!string.IsNullOrWhiteSpace(body))
            {
                request.AddStringBody(body, ContentType.Json);
            }

            return request;
        }
    }
}
