/*
 * Adds named styles to a Word package from XML text, skipping any whose style id is already
 * defined. The public add methods each check IsStyleExists first and then pass the XML string from
 * EmbeddedResourceFilesService to AddStyle. AddStyle creates the style definitions part and its
 * Styles root when missing, then appends the parsed style.
 */
using System.Linq;
using System.IO;
using System.Xml.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;



namespace ElriZa.Content
{
    public class WordStylesService : IWordStylesService
    {
        public const string LEAPWORDBILL_TABLE_STYLE = "LEAPWordbillTableStyle";
        public const string LEAPWORDBILL_SECTION_HEADER_STYLE = "LEAPWordbillHeaderStyle";
        public const string WORD_HYPERLINK_STYLE = "Hyperlink";

        public void AddLeapWordBillStyles(WordprocessingDocument document)
        {
            // Each of the two styles is checked separately, so calling this again adds only the
            // ones still missing.
            if (!IsStyleExists(document, LEAPWORDBILL_TABLE_STYLE))
            {
                string stylesXml = EmbeddedResourceFilesService.LEAPWordBillTableStyle;
                AddStyle(document, stylesXml);
            }
            if (!IsStyleExists(document, LEAPWORDBILL_SECTION_HEADER_STYLE))
            {
                string stylesXml = EmbeddedResourceFilesService.LEAPWordBillSectionHeaderStyle;
                AddStyle(document, stylesXml);
            }
        }

        public void AddHyperlinkStyle(WordprocessingDocument document)
        {
            if (!IsStyleExists(document, WORD_HYPERLINK_STYLE))
            {
                string stylesXml = EmbeddedResourceFilesService.HyperlinkStyle;
                AddStyle(document, stylesXml);
            }
        }

        /// <summary>
        /// StreamReader decodes as UTF-8 unless a byte order mark indicates another encoding.
        /// </summary>
        string BytesToStringConverted(byte[] bytes)
        {
            using (MemoryStream stream = new MemoryStream(bytes))
            {
                using (StreamReader sr = new StreamReader(stream))
                {
                    return sr.ReadToEnd();
                }
            }
        }

        /// <summary>
        /// Exact, case-sensitive comparison on StyleId; returns false when the document has no
        /// style definitions part or no Styles root.
        /// </summary>
        public bool IsStyleExists(WordprocessingDocument document, string styleId)
        {
            Styles styles = document.MainDocumentPart.StyleDefinitionsPart?.Styles;
            if (styles != null)
                return styles.Elements<Style>().Any(a => (string)(a.StyleId) == styleId);
            return false;
        }

        public void AddStyle(WordprocessingDocument document, string styleXml)
        {
            var styleDefinitionsPart = document.MainDocumentPart.StyleDefinitionsPart;
            if (styleDefinitionsPart == null)
            {
                styleDefinitionsPart = AddStylesPartToPackage(document);
            }
            if (styleDefinitionsPart.Styles == null)
            {
                styleDefinitionsPart.Styles = new Styles();
                styleDefinitionsPart.Styles.Save();
            }
            // The Style(string) constructor parses outer XML, so styleXml must be a single style
            // element in the wordprocessing namespace.
            Style style = new Style(styleXml);
            styleDefinitionsPart.Styles.Append(style);
        }


        private StyleDefinitionsPart AddStylesPartToPackage(WordprocessingDocument doc)
        {
            // Saving an empty Styles root gives the new part valid content before any style is
            // appended.
            StyleDefinitionsPart part = doc.MainDocumentPart.AddNewPart<StyleDefinitionsPart>();
            Styles root = new Styles();
            root.Save(part);
            return part;
        }
    }
}
