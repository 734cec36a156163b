/*
 * Carries a matter, region and session together with the array of paths to evaluate.
 */
using Newtonsoft.Json.Linq;

namespace ElriZa.JS.Contracts.Models
{
    public class EvaluatePathsRequest
    {
        public string matterId { get; set; }
        public string region { get; set; }
        public string[] paths { get; set; }
        /// <summary>
        /// Free-form JSON object whose shape is not checked here.
        /// </summary>
        public JObject parameters { get; set; }
        public string sessionId { get; set; }
    }
}
