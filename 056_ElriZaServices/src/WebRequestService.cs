/*
 * Sends JSON POST, PUT and DELETE requests synchronously with HttpWebRequest and deserializes each
 * response body into the requested type with Json.NET. Headers come from ApiRequestHelper, which
 * receives the optional explicit token and the ITokenService resolved once in the constructor from
 * ServiceLocator.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Utils;
using Newtonsoft.Json;
using System;
using System.IO;
using System.Net;

namespace ElriZa.Services
{
    public class WebRequestService
    {
        private readonly ITokenService _tokenService;
        /// <summary>
        /// ITokenService must already be registered with the service locator when this object is
        /// created.
        /// </summary>
        public WebRequestService()
        {
            _tokenService = ServiceLocator.Resolve<ITokenService>();
        }
        /// <summary>
        /// endpointUrl must use http or https, since the response is cast to HttpWebResponse.
        /// Non-success status codes make GetResponse throw a WebException instead of returning.
        /// </summary>
        public TpostResponse Post<TpostResponse, TpostRequest>(TpostRequest postRequest, string endpointUrl, string token = null)
        {
            var request = WebRequest.Create(endpointUrl);
            ApiRequestHelper.ApplyDefaultRequestHeaders(request, token, _tokenService);
            request.Method = "POST";
            request.ContentType = "application/json";

            var postBody = JsonConvert.SerializeObject(postRequest);

            // Disposing the writer closes the request stream, which has to happen before
            // GetResponse sends the request.
            using (var streamWriter = new StreamWriter(request.GetRequestStream()))
            {
                streamWriter.Write(postBody);
            }

            var httpResponse = (HttpWebResponse)request.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                // Convert.ChangeType returns the deserialized object unchanged because it already
                // has the target type. A null result passes through for reference types but throws
                // InvalidCastException for value types.
                return (TpostResponse)Convert.ChangeType(JsonConvert.DeserializeObject<TpostResponse>(streamReader.ReadToEnd()),
                    typeof(TpostResponse));
            }
        }

        public TputResponse Put<TputResponse, TputRequest>(TputRequest putRequest, string endpointUrl, string token = null)
        {
            var request = WebRequest.Create(endpointUrl);
            ApiRequestHelper.ApplyDefaultRequestHeaders(request, token, _tokenService);
            request.Method = "PUT";
            request.ContentType = "application/json";

            var putBody = JsonConvert.SerializeObject(putRequest);

            using (var streamWriter = new StreamWriter(request.GetRequestStream()))
            {
                streamWriter.Write(putBody);
            }
            
            var httpResponse = (HttpWebResponse)request.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return (TputResponse)Convert.ChangeType(JsonConvert.DeserializeObject<TputResponse>(streamReader.ReadToEnd()),
                      typeof(TputResponse));
            }
        }

        /// <summary>
        /// No body is written; only the response is read and deserialized.
        /// </summary>
        public TdeleteResponse Delete<TdeleteResponse>(string endpointUrl, string token = null)
        {

            var request = WebRequest.Create(endpointUrl);
            ApiRequestHelper.ApplyDefaultRequestHeaders(request, token, _tokenService);
            request.Method = "DELETE";
            request.ContentType = "application/json";
            var httpResponse = (HttpWebResponse)request.GetResponse();
            using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
            {
                return (TdeleteResponse)Convert.ChangeType(JsonConvert.DeserializeObject<TdeleteResponse>(streamReader.ReadToEnd()),
                       typeof(TdeleteResponse));
            }
        }
    }
}
