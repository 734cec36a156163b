using System.Linq;
using System.Xml.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Utils;

namespace ElriZa.Services
{
    /// <summary>
    /// A user's PDF security preference from their prefs XML (PDFSecurity: Secured, IsSpecificPW,
    /// Password); no file or no section means unsecured.
    /// </summary>
    public class PdfSecurityService : IPdfSecurityService
    {
        private readonly ILeapPathService _leapPathService;

        public PdfSecurityService(ILeapPathService leapPathService)
        {
            _leapPathService = leapPathService;
        }

        public PDFSecurityInfo GetUserPdfSecurity(string userId)
        {
            var path = _leapPathService.UserPrefsXMLPath(userId);
            var section = System.IO.File.Exists(path) ? XMLUtil.LoadXMLFile(path).DescendantsAndSelf("PDFSecurity").FirstOrDefault() : null;
            if (section == null)
            {
                return new PDFSecurityInfo();
            }
            return new PDFSecurityInfo
            {
                Secured = IsTrue(section.Element("Secured")),
                IsSpecificPW = IsTrue(section.Element("IsSpecificPW")),
                Password = section.Element("Password")?.Value ?? string.Empty
            };
        }

        private static bool IsTrue(XElement element)
        {
            var value = element?.Value?.Trim();
            return value == "1" || string.Equals(value, "true", System.StringComparison.OrdinalIgnoreCase);
        }
    }
}
