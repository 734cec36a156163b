/*
 * Reports one path's outcome as a loosely typed result, status text and error.
 */
namespace ElriZa.JS.Contracts.Models
{
    public class PathResult
    {
        public object result { get; set; }
        public string status { get; set; }
        public string error { get; set; }
        public string path { get; set; }
    }
}
