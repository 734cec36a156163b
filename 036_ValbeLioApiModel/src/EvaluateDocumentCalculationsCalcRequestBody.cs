/*
 * Request body for running calculation function text within an execution context. It can send
 * parameters in two forms, as an object array under params and as one encoded string under
 * encodedParams.
 */
using Newtonsoft.Json;

namespace ValbeLio.Api.Model
{
    public class EvaluateDocumentCalculationsCalcRequestBody : ICalcRequestBody
    {
        [JsonProperty(PropertyName = "executionContext")]
        public IContext ExecutionContext { get; set; }
        [JsonProperty(PropertyName = "fnText")]
        public string FnText { get; set; }
        [JsonProperty(PropertyName = "params")]
        public object[] Params { get; set; }
        [JsonProperty(PropertyName = "encodedParams")]
        public string EncodedParams { get; set; }
    }
}
