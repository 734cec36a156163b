/*
 * Requests storing an array of path values for one matter and region.
 */
namespace ElriZa.JS.Contracts.Models
{
    public class SaveValuesRequest
    {
        public string matterId { get; set; }
        public string region { get; set; }
        public PathValue[] pathValues { get; set; }
        /// <summary>
        /// Starts empty rather than null when never assigned.
        /// </summary>
        public string sessionId { get; set; } = "";
    }
}
