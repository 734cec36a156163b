/*
 * Base result extended with the field reference string it was produced for.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class FieldResult<T> : BaseResult<T>
    {
        [JsonProperty(PropertyName = "fieldRef")]
        public string FieldRef { get; set; }
    }
}
