/*
 * Supplies matter, region, firm, document and default file identifiers together with an access
 * token.
 */
namespace ElriZa.JS.Contracts.Models
{
    public class SessionRequest
    {
        public string matterId { get; set; }
        public string defaultFileId { get; set; }
        public string accessToken { get; set; }
        public string region { get; set; }
        public string documentId { get; set; }
        public string firmId { get; set; }
    }
}
