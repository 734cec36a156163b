/*
 * Collects content controls and bookmark starts from Word packages for later updating.
 * GetContentControls and GetBookmarkStarts walk the main body, then every header, then every
 * footer, then footnotes and endnotes when those parts exist, appending matches in that order.
 * GetBookmarkStarts then keeps only bookmarks whose name is "b_" followed by a GUID.
 * contentControls works on any single part instead of a whole document.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Wordprocessing;

namespace ElriZa.Content.OpenXmlUpdate
{
    public static class Extensions
    {
        public static IEnumerable<OpenXmlElement> contentControls(this OpenXmlPart part)
        {
            var elements = part.RootElement.Descendants();
            // Only block-level and run-level structured document tags match; other SDT element
            // types are not returned.
            return elements.Where(e => (e is SdtBlock || e is SdtRun));
        }

        public static List<SdtElement> GetContentControls(this WordprocessingDocument doc)
        {
            var ccList = doc.MainDocumentPart.Document.Body.Descendants<SdtElement>().ToList();
            foreach (var hdrPart in doc.MainDocumentPart.HeaderParts)
            {
                ccList.AddRange(hdrPart.Header.Descendants<SdtElement>().ToList());
            }

            foreach (var fokterPart in doc.MainDocumentPart.FooterParts)
            {
                ccList.AddRange(fokterPart.Footer.Descendants<SdtElement>().ToList());
            }

            // A document may have no footnotes part, so the null check keeps the loop from
            // dereferencing a missing part.
            if (doc.MainDocumentPart.FootnotesPart != null)
            {
                // Each child of the footnotes root is scanned in turn, so tags inside separator
                // entries are included too.
                foreach (var item in doc.MainDocumentPart.FootnotesPart.Footnotes)
                {
                    ccList.AddRange(item.Descendants<SdtElement>().ToList());
                }
            }

            if (doc.MainDocumentPart.EndnotesPart != null)
            {
                foreach (var item in doc.MainDocumentPart.EndnotesPart.Endnotes)
                {
                    ccList.AddRange(item.Descendants<SdtElement>().ToList());
                }
            }

            return ccList;
        }

        public static List<BookmarkStart> GetBookmarkStarts(this WordprocessingDocument doc)
        {
            var ccList = doc.MainDocumentPart.Document.Body.Descendants<BookmarkStart>().ToList();
            foreach (var hdrPart in doc.MainDocumentPart.HeaderParts)
            {
                ccList.AddRange(hdrPart.Header.Descendants<BookmarkStart>().ToList());
            }

            foreach (var fokterPart in doc.MainDocumentPart.FooterParts)
            {
                ccList.AddRange(fokterPart.Footer.Descendants<BookmarkStart>().ToList());
            }

            if (doc.MainDocumentPart.FootnotesPart != null)
            {
                foreach (var item in doc.MainDocumentPart.FootnotesPart.Footnotes)
                {
                    ccList.AddRange(item.Descendants<BookmarkStart>().ToList());
                }
            }

            if (doc.MainDocumentPart.EndnotesPart != null)
            {
                foreach (var item in doc.MainDocumentPart.EndnotesPart.Endnotes)
                {
                    ccList.AddRange(item.Descendants<BookmarkStart>().ToList());
                }
            }
            // Filtering runs after all parts are gathered, so the returned list keeps the body,
            // header, footer, footnote and endnote order.
            var mybookmarks = ccList.Where(b =>
            {
                var bookmarkName = b.Name?.Value;
                if (string.IsNullOrWhiteSpace(bookmarkName)) return false;
                // The prefix check is case-insensitive, so "B_" also matches, and it guarantees at
                // least two characters before Substring(2). For example, "b_" plus 32 hex digits
                // passes, while "b_x" fails both parses.
                return bookmarkName.StartsWith("b_", StringComparison.OrdinalIgnoreCase) && (Guid.TryParse(bookmarkName.Substring(2), out var _) || Guid.TryParseExact(bookmarkName.Substring(2), "N", out var _));
            }).ToList();

            return mybookmarks;
        }
    }
}
