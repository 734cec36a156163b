/*
 * Response wrapper that pairs a type string with one MatterTypeScheme in Data.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class GetMatterTypeSchemeResponse
    {
        public string? Type { get; set; }
        public MatterTypeScheme? Data { get; set; }
    }
}
