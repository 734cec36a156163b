/*
 * Filter options for fields; both type arrays are null, not empty, until assigned.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class FieldsFilter
    {
        public bool SignatureFieldsOnly { get; set; }
        public bool HideColumns { get; set; }
        public string[] AllowedTypes { get; set; }
        public string[] DisallowedTypes { get; set; }
    }
}
