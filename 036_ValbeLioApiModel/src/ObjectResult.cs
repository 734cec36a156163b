/*
 * Base result extended with the id of the object it describes.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class ObjectResult<T> : BaseResult<T>
    {
        [JsonProperty(PropertyName = "objectId")]
        public string ObjectId { get; set; }
    }
}
