/*
 * Checks a Word document's compatibility level against the running Word version and can raise it,
 * reading the major version from Application.Version and the level from the document's
 * CompatibilityMode.
 */
using System;
using ElriZa.Services.Contracts;
using Word = Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public class DocumentCompatibilityService : IDocumentCompatibilityService
    {
        public bool CanUpgrade(Word.Document document)
        {
            return GetWordApplicationVersion(document) >= 16;
        }

        public bool SupportsContentControls(Word.Document document)
        {
            int version = GetWordApplicationVersion(document);
            return document.CompatibilityMode >= 15 && version >= 15;
        }

        public void UpgradeToLatest(Word.Document document)
        {
            int version = GetWordApplicationVersion(document);

            // A document is converted only when it is below mode 15 and opened in Word 16 or
            // later; otherwise nothing happens.
            if (document.CompatibilityMode < 15 && version >= 16)
            {
                document.Convert();
            }
        }

        private int GetWordApplicationVersion(Word.Document document)
        {
            // The first two characters give the major version, e.g. "16.0" yields 16.
            var version = int.Parse(document.Application.Version.Substring(0, 2));
            return version;
        }
    }
}
