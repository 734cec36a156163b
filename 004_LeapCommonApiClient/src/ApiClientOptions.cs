/*
 * Base address that requests resolve against, plus the name of the HttpClient to create.
 */
using System;

namespace Leap.Common.ApiClient
{
    public class ApiClientOptions
    {
        public Uri ServiceUrlBase { get; set; }
        public string ClientName { get; set; }
    }
}
