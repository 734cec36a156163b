/*
 * Carries the API's error message, the request URI, the status code and the reason phrase of a
 * failed call, and combines them into one readable exception message.
 */
using System;
using System.Net;

namespace Leap.Common.ApiClient
{
    public class ApiClientException : Exception
    {
        public string ApiError { get; }
        public Uri RequestUri { get; }

        public HttpStatusCode StatusCode { get; }

        public string ReasonPhrase { get; }
        public ApiClientException(string apiError, Uri requestUri, HttpStatusCode statusCode, string reasonPhrase)
          : base(FormatMessage(apiError, requestUri, statusCode, reasonPhrase))
        {
            ApiError = apiError;
            RequestUri = requestUri;
            StatusCode = statusCode;
            ReasonPhrase = reasonPhrase;
        }

        public ApiClientException(string apiError, Uri requestUri, HttpStatusCode statusCode, string reasonPhrase, Exception inner)
          : base(FormatMessage(apiError, requestUri, statusCode, reasonPhrase), inner)
        {
            ApiError = apiError;
            RequestUri = requestUri;
            StatusCode = statusCode;
            ReasonPhrase = reasonPhrase;
        }

        private static string FormatMessage(string apiError, Uri requestUri, HttpStatusCode statusCode, string reasonPhrase)
        {
            // A null apiError is shown as 'Unknown API error' and the status as a number; for
            // example null, /orders, 404 and Not Found give "An API error occured 'Unknown API
            // error' for /orders. HttpStatus: 404 Not Found".
            return string.Format("An API error occured '{0}' for {1}. HttpStatus: {2} {3}", apiError ?? "Unknown API error", requestUri, (int)statusCode, reasonPhrase);
        }
    }
}
