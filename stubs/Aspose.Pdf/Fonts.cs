// Part of the Aspose.Pdf stand-in: PDFsharp needs a font for form text fields where the system offers none it
// can find (Mono on Linux); this falls back to the Segoe WP faces PDFsharp ships.
using PdfSharp.Fonts;
using PdfSharp.WPFonts;

namespace Aspose.Pdf
{
    internal class FallbackFonts : IFontResolver
    {
        private static readonly object gate = new object();

        public FontResolverInfo ResolveTypeface(string familyName, bool bold, bool italic)
        {
            return new FontResolverInfo(bold ? "SegoeWPBold" : "SegoeWP", false, italic);
        }

        public byte[] GetFont(string faceName)
        {
            return faceName == "SegoeWPBold" ? FontDataHelper.SegoeWPBold : FontDataHelper.SegoeWP;
        }

        internal static void Ensure()
        {
            lock (gate)
            {
                if (GlobalFontSettings.FontResolver == null && GlobalFontSettings.FallbackFontResolver == null)
                {
                    GlobalFontSettings.FallbackFontResolver = new FallbackFonts();
                }
            }
        }
    }
}
