/*
 * JSON shape of an asynchronous request, its id and processing status, mapped to camelCase keys by
 * Newtonsoft attributes.
 */
#region Using directives

using System;
using Leap.Common.AsyncRequest.Models;
using Newtonsoft.Json;

#endregion

namespace RenteFen.Client.Common.Models;

public class AsyncRequest
{
    [JsonProperty("requestId")]
    public Guid RequestId { get; set; }

    [JsonProperty("processStatus")]
    public AsyncRequestProcessStatus ProcessStatus { get; set; }
}
