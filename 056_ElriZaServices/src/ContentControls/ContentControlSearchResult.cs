/*
 * Builds one search hit for a Word content control: its title, a colored category tag read from
 * the control's Tag text, and a short snippet of the surrounding text. The constructor sets the
 * tag first. Unless the document info reports the document as locked, it then finds the enclosing
 * paragraph and takes the text before and after the control, clipped to that paragraph. Last, it
 * takes the control's own text, cut to fit what is left of a 300-character budget. The after-text
 * step reads BeforeFieldText, so the before-text must be set first.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Services.Contracts;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using System;

namespace ElriZa.Services.ContentControls
{
    public class ContentControlSearchResult
    {
        /// <summary>
        /// Budget shared by the before, control and after text; the control's share is never below
        /// 100, so a hit can exceed this.
        /// </summary>
        public const int MAX_LENGTH = 300;
        public string Title { get; set; }
        public ContentControl Field { get; set; }
        public Tag FieldTag { get; set; }
        public string BeforeFieldText { get; set; }
        public string FieldText { get; set; }
        public string AfterFieldText { get; set; }

        public ContentControlSearchResult(ITalveRexumentInfo talveRexInfo, ContentControl cc)
        {
            Title = cc.Title;
            Field = cc;
            FieldTag = GetTag(cc);
            // For a locked document the three text properties stay null, and only Title, Field and
            // FieldTag are set.
            if (!talveRexInfo.LeapLockedDocument)
            {
                Range paragraphRange = GetParagraphRange(cc);
                BeforeFieldText = GetTextBeforeContentControl(cc.Range, paragraphRange);
                AfterFieldText = GetTextAfterContentControl(cc.Range, paragraphRange);
                // Can go negative when the surrounding text is long; GetContentControlText raises
                // anything under 100 back to 100. Example: 150 before plus 120 after leaves 30,
                // which becomes 100.
                int maxLength = MAX_LENGTH - BeforeFieldText.Length - AfterFieldText.Length;
                FieldText = GetContentControlText(cc, maxLength);
            }
        }

        /// <summary>
        /// Works on a copy, so the control's own range is not moved.
        /// </summary>
        private Range GetParagraphRange(ContentControl cc)
        {
            Range range = cc.Range.Duplicate;
            object paragraphMark = "\r";
            object direction = WdConstants.wdBackward;
            range.MoveStartUntil(ref paragraphMark, ref direction);
            // The two object variables are reused with their roles swapped, so this call still
            // gets the mark as its characters and forward as its count.
            direction = "\r";
            paragraphMark = WdConstants.wdForward;
            range.MoveEndUntil(ref direction, ref paragraphMark);
            return range;
        }

        private string GetContentControlText(ContentControl cc, int maxLength)
        {
            if (maxLength < 100)
            {
                maxLength = 100;
            }
            string text = cc.Range.Text;
            if (text.Length > maxLength)
            {
                // Example: with maxLength 100, a 250-character text becomes its first 97
                // characters plus three dots, exactly 100.
                text = text.Substring(0, maxLength - 3) + "...";
            }
            return text;
        }

        private string GetTextBeforeContentControl(Range ccRange, Range paragraphRange)
        {
            // Collapses a copy to the control's start and steps back ten words; if it cannot move,
            // as at the document start, the result stays empty.
            Range range = ccRange.Duplicate;
            object unit = WdCollapseDirection.wdCollapseStart;
            range.Collapse(ref unit);
            unit = WdUnits.wdWord;
            object count = -10;
            int unitsMoved = range.Move(ref unit, ref count);
            string text = string.Empty;
            if (unitsMoved != 0)
            {
                // Keeps the snippet inside the paragraph when fewer than ten words precede the
                // control in it.
                if (paragraphRange.Start > range.Start)
                {
                    range.Start = paragraphRange.Start;
                }
                range.End = ccRange.Start;
                text = range.Text;
                if (text == null)
                {
                    text = string.Empty;
                }
            }
            return text;
        }

        private string GetTextAfterContentControl(Range ccRange, Range paragraphRange)
        {
            Range range = ccRange.Duplicate;
            object unit = WdCollapseDirection.wdCollapseEnd;
            range.Collapse(ref unit);
            // Twice as much trailing text is taken when nothing was found before the control.
            int wordCount = string.IsNullOrEmpty(BeforeFieldText) ? 20 : 10;
            unit = WdUnits.wdWord;
            object count = wordCount;
            int unitsMoved = range.Move(ref unit, ref count);
            string text = string.Empty;
            if (unitsMoved != 0)
            {
                // The forward step only marks the far end; the start is reset to the control's
                // end, and the end is clamped to the paragraph end.
                range.Start = ccRange.End;
                if (paragraphRange.End < range.End)
                {
                    range.End = paragraphRange.End;
                }
                text = range.Text;
                if (text == null)
                {
                    text = string.Empty;
                }
            }
            return text;
        }

        /// <summary>
        /// Returns null for an untitled control. Otherwise a conditional-field marker in the tag
        /// wins; failing that, the case-insensitive mappingType of the JSON tag picks one of four
        /// tags, and Field and Calculation share a color.
        /// </summary>
        private Tag GetTag(ContentControl contentControl)
        {
            if (string.IsNullOrWhiteSpace(contentControl.Title))
            {
                return null;
            }
            if (contentControl.Tag != null && contentControl.Tag.Contains("LEAPConditionalField"))
            {
                return new Tag
                {
                    TagName = "ConditionalField",
                    TagColor = "#87cd79"
                };
            }
            // Reads the tag as JSON from here on. An empty or non-JSON tag gives a null tag.
            MappingType result;
            bool parsed;
            try
            {
                dynamic val = JsonConvert.DeserializeObject<object>(contentControl.Tag);
                parsed = Enum.TryParse(Convert.ToString(val.mappingType), true, out result);
            }
            catch (Exception)
            {
                return null;
            }
            if (parsed)
            {
                Tag tag;
                switch (result)
                {
                    default:
                        tag = null;
                        break;
                    case MappingType.Field:
                        tag = new Tag
                        {
                            TagName = "Field",
                            TagColor = "#f9c643"
                        };
                        break;
                    case MappingType.Question:
                        tag = new Tag
                        {
                            TagName = "Question",
                            TagColor = "#9ec4e2"
                        };
                        break;
                    case MappingType.Calculation:
                        tag = new Tag
                        {
                            TagName = "Calculation",
                            TagColor = "#f9c643"
                        };
                        break;
                    case MappingType.WordAppData:
                        tag = new Tag
                        {
                            TagName = "WordAppData",
                            TagColor = "#1e365e"
                        };
                        break;
                }
                return tag;
            }
            return null;
        }
    }
}
