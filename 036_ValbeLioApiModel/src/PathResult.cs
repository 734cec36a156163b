/*
 * Base result extended with the evaluated path string and a sequence of trace strings.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ValbeLio.Api.Model
{
    public class PathResult<T> : BaseResult<T>
    {
        [JsonProperty(PropertyName = "path")]
        public string Path { get; set; }
        [JsonProperty(PropertyName = "trace")]
        public IEnumerable<string> Trace { get; set; }
    }
}
