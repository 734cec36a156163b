/*
 * Checks whether a Document can be upgraded or supports content controls, and upgrades it to the
 * latest.
 */
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public interface IDocumentCompatibilityService
    {
        bool CanUpgrade(Document document);
        bool SupportsContentControls(Document document);
        void UpgradeToLatest(Document document);
    }

}
