/*
 * Common shape of engine responses: a typed result, a status string and an untyped error value.
 * Subclasses extend it with the fields that identify what the result describes.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public abstract class BaseResult <T>
    {
        [JsonProperty(PropertyName = "result")]
        public T Result { get; set; }
        [JsonProperty(PropertyName = "status")]
        public string Status { get; set; }
        [JsonProperty(PropertyName = "error")]
        public object Error { get; set; }
    }
}
