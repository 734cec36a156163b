/*
 * Returns matter values keyed by string, alongside the list of available paths; both collections
 * are null until assigned.
 */
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    public class EvaluatePathsMatterValuesResponse
    {
        public Dictionary<string, string> MatterValues { get; set; }
        public List<string> AvailablePaths { get; set; }
    }
}
