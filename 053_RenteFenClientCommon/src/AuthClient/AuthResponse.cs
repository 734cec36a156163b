/*
 * Holds the JSON shapes the token endpoint returns: access and refresh tokens on success, and an
 * error code and description on failure. It also defines the exception AuthClient throws for
 * failed responses, which carries the HTTP status and whether a retry is allowed.
 */
using System;
using System.Net;
using System.Text.Json.Serialization;

namespace RenteFen.Client.Common.AuthClient;

public class AuthResponse
{
    [JsonPropertyName("access_token")]
    public string? AccessToken { get; set; }
    
    [JsonPropertyName("refresh_token")]
    public string? RefreshToken { get; set; }
}
    public class AuthErrorResponse
    {
        [JsonPropertyName("error")]
        public string? Error { get; set; }
        [JsonPropertyName("error_description")]
        public string? ErrorDescription { get; set; }
    }

    public class AuthApiException : Exception
    {
        public AuthApiException(HttpStatusCode? statusCode, bool canRetry)
        {
            StatusCode = statusCode;
            CanRetry = canRetry;
        }   
        public AuthApiException(HttpStatusCode? statusCode, bool canRetry, string message) : base(message)
        {
            StatusCode = statusCode;
            CanRetry = canRetry;
        }
        public AuthApiException(HttpStatusCode? statusCode, bool canRetry, string message, Exception innerException) : base(message, innerException)
        {
            StatusCode = statusCode;
            CanRetry = canRetry;
        }
        
        public HttpStatusCode? StatusCode { get; }
        /// <summary>
        /// The retry predicate in AuthClient reads this flag; ThrowErrorResponse sets it only for
        /// transient statuses.
        /// </summary>
        public bool CanRetry { get; }
    }
