/*
 * Generic request body that sets a typed value on a field given as any IFieldRef, such as a
 * FieldDefinition or a PathDefinition. Json.NET writes the properties of whichever type is
 * assigned.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class SetValueByFieldRefCalcRequestBody<T> : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "fieldRef")]
        public IFieldRef FieldRef { get; set; }
        [JsonProperty(PropertyName = "value")]
        public T Value { get; set; }
    }
}
