/*
 * Error response shape with a message, a code and a status string, plus an untyped error value
 * that can hold whatever JSON structure the response carries.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class ErrorResult
    {
        [JsonProperty(PropertyName = "message")]
        public string Message { get; set; }
        [JsonProperty(PropertyName = "code")]
        public string Code { get; set; }
        [JsonProperty(PropertyName = "status")]
        public string Status { get; set; }
        [JsonProperty(PropertyName = "error")]
        public object Error { get; set; }
    }
}
