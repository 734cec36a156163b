/*
 * Base result extended with the table id and file order of the object it describes.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class ObjectByTableIdFileOrderResult<T> : BaseResult<T>
    {
        [JsonProperty(PropertyName = "tableId")]
        public string TableId { get; set; }
        [JsonProperty(PropertyName = "fileOrder")]
        public int FileOrder { get; set; }
    }
}
