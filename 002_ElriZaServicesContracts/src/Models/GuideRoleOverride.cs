/*
 * For a matter type and table, names a replacement guide id for an original guide id.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class GuideRoleOverride
    {
        public string? MatterTypeId { get; set; }
        public string? OriginalGuideId { get; set; }
        public string? TableId { get; set; }
        public string? ReplacementGuideId { get; set; }
    }
}
