/*
 * Response wrapper that pairs a type string with a sequence of MatterTypeData entries.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class GetMatterTypesResponse
    {
        public string? Type { get; set; }
        public IEnumerable<MatterTypeData>? Data { get; set; }
    }
}
