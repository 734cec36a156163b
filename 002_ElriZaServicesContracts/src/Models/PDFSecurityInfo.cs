/*
 * PDF security settings; Password starts as an empty string, not null.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class PDFSecurityInfo
    {
        public bool Secured { get; set; }
        public bool IsSpecificPW { get; set; }
        public string Password { get; set; } = string.Empty;
    }
}
