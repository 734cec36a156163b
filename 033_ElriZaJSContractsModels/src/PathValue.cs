/*
 * Pairs a path and its definable-table path with a double value.
 */
namespace ElriZa.JS.Contracts.Models
{
    public class PathValue
    {
        public string definableTablePath { get; set; }

        public string path { get; set; }

        public double value { get; set; }
    }
}
