/*
 * Adds a shared set of headers to outgoing requests for three HTTP stacks: HttpRequestMessage,
 * WebRequest and RestSharp's RestRequest. The set is a bearer Authorization header, an
 * x-User-Agent built from the static ProductVersion, and a fixed x-LEAPData-Version of 1. It also
 * includes an x-LEAPData-Type value from ITokenService.GenerateTOTP when that value is not blank.
 * ProductVersion is static, so setting it once affects every later request in the process.
 */
using ElriZa.Services.Contracts;
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;

namespace ElriZa.Services.Utils
{
    public static class ApiRequestHelper
    {
        private static string _productVersion = "Unknown";

        public static string ProductVersion
        {
            get => _productVersion;
            // Blank values are ignored and the previous value is kept; other values are trimmed,
            // so " abc " makes the agent header "auto abc calc".
            set
            {
                if (!string.IsNullOrWhiteSpace(value))
                {
                    _productVersion = value.Trim();
                }
            }
        }

        /// <summary>
        /// Unlike the other two overloads, this one adds Authorization even when accessToken is
        /// blank.
        /// </summary>
        public static void ApplyDefaultRequestHeaders(this HttpRequestMessage request, string accessToken,
            ITokenService tokenService)
        {
            request.Headers.Add("Authorization", "Bearer " + accessToken);
            request.Headers.Add("x-User-Agent", "auto " + ProductVersion + " calc");
            request.Headers.Add("x-LEAPData-Version", "1");

            var leapDataTypeHeader = tokenService.GenerateTOTP();
            if (!string.IsNullOrWhiteSpace(leapDataTypeHeader))
            {
                request.Headers.Add("x-LEAPData-Type", leapDataTypeHeader);
            }
        }

        public static void ApplyDefaultRequestHeaders(this WebRequest request, string accessToken,
            ITokenService tokenService)
        {
            if (!string.IsNullOrWhiteSpace(accessToken))
            {
                request.Headers.Add("Authorization", "Bearer " + accessToken);
            }

            request.Headers.Add("x-User-Agent", "auto " + ProductVersion + " calc");
            request.Headers.Add("x-LEAPData-Version", "1");
            var leapDataTypeHeader = tokenService.GenerateTOTP();
            if (!string.IsNullOrWhiteSpace(leapDataTypeHeader))
            {
                request.Headers.Add("x-LEAPData-Type", leapDataTypeHeader);
            }
        }

        /// <summary>
        /// Use this function to ensure default headers are included in RestSharp requests
        /// </summary>
        /// <param name="request"></param>
        public static void ApplyDefaultRequestHeaders(this RestRequest request, ITokenService tokenService,
            string accessToken = null)
        {
            // accessToken is optional here and comes last, so RestSharp callers without a token
            // get every header except Authorization.
            if (!string.IsNullOrWhiteSpace(accessToken))
            {
                request.AddHeader("Authorization", "Bearer " + accessToken);
            }

            request.AddHeader("x-User-Agent", "auto " + ProductVersion + " calc");
            request.AddHeader("x-LEAPData-Version", "1");
            var leapDataTypeHeader = tokenService.GenerateTOTP();
            if (!string.IsNullOrWhiteSpace(leapDataTypeHeader))
            {
                request.AddHeader("x-LEAPData-Type", leapDataTypeHeader);
            }
        }
    }
}
