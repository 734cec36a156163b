/*
 * Static Word interop helpers that look for fields carrying a LeapTag at the edges of a document,
 * plus one that runs a paragraph-mark Find on a paragraph. Both checks accept a range but use it
 * only to reject a collapsed range and to reach its document. The probe they inspect is built from
 * the whole-document range, so the result does not depend on where the passed range lies.
 */
using ElriZa.Core;
using ElriZa.Content.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Extensions;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Utils;
using Microsoft.Office.Interop.Word;
using System;
using System.Windows;
using static ElriZa.DocumentHelper;
using Task = System.Threading.Tasks.Task;

namespace ElriZa.Services
{
    public class BookmarkFieldsUpdateService
    {
        public static void ShowHideBookmarkFieldsContent(IWordDocumentProvider wordDocumentProvider)
        {
        }

        /// <summary>
        /// A null paragraph is a no-op. Otherwise it runs Find on the paragraph's own range for ^p,
        /// Word's code for a paragraph mark, with an empty replacement string.
        /// </summary>
        private static void CombineWithNextParagraph(Paragraph currentParagraph)
        {
            if (currentParagraph == null) return;
            Range range = currentParagraph.Range;

            range.Find.Text = "^p";
            range.Find.Execute(ReplaceWith: string.Empty);
        }

        /// <summary>
        /// Probes the first character of the document: the whole range is collapsed to its start
        /// and its start is moved back one character. With checkParagraph, the fields of the
        /// probe's first paragraph are scanned instead of the probe's own fields.
        /// </summary>
        private static bool CheckIfInsideField(Range leapTagBookmarkRange, bool checkParagraph = false)
        {
            // check for available field, before and after start and end
            if (leapTagBookmarkRange.Start != leapTagBookmarkRange.End)
            {
                var range = leapTagBookmarkRange.Document.Range();

                range.Collapse(WdCollapseDirection.wdCollapseStart);
                range.MoveStart(WdUnits.wdCharacter, -1);

                var fields = checkParagraph == false ? range.Fields : range.Paragraphs.First.Range.Fields;
                if (fields.Count > 0)
                {
                    // Word collections are 1-based, hence 1 to Count. The first field with any
                    // LeapTag decides the result: false if it is a hyperlink field starting before
                    // the probe, otherwise true. Untagged fields are skipped, and no tagged field
                    // means false.
                    for (int item = 1; item <= fields.Count; item++)
                    {
                        Field field = fields[item];

                        if (field.GetTagCount<LeapTag>() > 0)
                        {
                            if (fields[item].LeapRange().Start < range.Start && (field.Type == WdFieldType.wdFieldHyperlink))
                            {
                                return false;
                            }
                            return true;
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns false for a collapsed range. The probe is the whole-document range collapsed
        /// to its end and widened back one character, and the fields of the probe's paragraph are
        /// then scanned.
        /// </summary>
        private static bool CheckIfEndOfField(Range leapTagBookmarkRange)
        {
            // check for available field, before and after start and end
            if (leapTagBookmarkRange.Start != leapTagBookmarkRange.End)
            {
                var range = leapTagBookmarkRange.Document.Range();

                range.Collapse(WdCollapseDirection.wdCollapseEnd);
                range.MoveStart(WdUnits.wdCharacter, -1);

                var paragraphRange = leapTagBookmarkRange.Document.Range();
                paragraphRange.SetRange(range.Paragraphs.First.LeapRange().Start, range.Paragraphs.First.LeapRange().End);

                var fields = paragraphRange.Fields;
                if (fields.Count > 0)
                {
                    // Walks the paragraph's fields from last to first, 1-based. A tagged field
                    // ending exactly at the probe's end, which is the document end, gives true;
                    // reaching a tagged field that starts there stops the scan with false.
                    for (int item = fields.Count - 1; item > 0; item--)
                    {
                        Field field = fields[item];
                        if (field.GetTagCount<LeapTag>() > 0)
                        {
                            if (fields[item].LeapRange().End == range.End) return true;
                            if (fields[item].LeapRange().Start == range.End) break;
                        }
                    }
                }
            }
            return false;
        }
    }
}
