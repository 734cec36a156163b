/*
 * Loads text resources embedded in the assembly that holds WordStylesService and caches each one
 * on first read. Every property follows the same pattern: a null backing field triggers ReadFile,
 * and the result is kept for later calls. ReadFile prefixes the resource name with that assembly's
 * simple name and a dot.
 */
using System.IO;
using System.Reflection;

namespace ElriZa.Content
{
    public class EmbeddedResourceFilesService
    {
        static string _FieldFormats;
        public static string FieldFormats
        {
            get
            {
                if (_FieldFormats == null)
                {
                    _FieldFormats = ReadFile("SelriTixter.FieldFormats.json");
                }
                return _FieldFormats;
            }
        }

        static string _HyperlinkStyle;
        public static string HyperlinkStyle
        {
            get
            {
                if (_HyperlinkStyle == null)
                {
                    _HyperlinkStyle = ReadFile("WordStyles.Hyperlink.xml");
                }
                return _HyperlinkStyle;
            }
        }

        static string _LEAPWordBillSectionHeaderStyle;
        public static string LEAPWordBillSectionHeaderStyle
        {
            get
            {
                if (_LEAPWordBillSectionHeaderStyle == null)
                {
                    _LEAPWordBillSectionHeaderStyle = ReadFile("WordStyles.LEAPWordBillSectionHeaderStyle.xml");
                }
                return _LEAPWordBillSectionHeaderStyle;
            }
        }

        static string _LEAPWordBillTableStyle;
        public static string LEAPWordBillTableStyle
        {
            get
            {
                if (_LEAPWordBillTableStyle == null)
                {
                    _LEAPWordBillTableStyle = ReadFile("WordStyles.LEAPWordBillTableStyle.xml");
                }
                return _LEAPWordBillTableStyle;
            }
        }

        /// <summary>
        /// A missing resource gives a null stream, which makes the StreamReader constructor throw;
        /// the calling property's backing field then stays null, so the next access tries again.
        /// </summary>
        private static string ReadFile(string resourceName)
        {
            var assembly = typeof(WordStylesService).Assembly;
            var fullResourceName = assembly.GetName().Name + "."  + resourceName;
            using (Stream stream = assembly.GetManifestResourceStream(fullResourceName))
            using (StreamReader reader = new StreamReader(stream))
            {
                return reader.ReadToEnd();
            }
        }
    }
}
