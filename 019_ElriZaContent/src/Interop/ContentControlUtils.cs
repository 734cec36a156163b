/*
 * Gathers Word content controls from every story of a document, including headers, footers and any
 * linked ranges reached through NextStoryRange, and narrows them by tag text, control type or XML
 * mapping. Most public getters delegate to one story walk, so each call re-enumerates the whole
 * document, and callers needing several views pay for several walks. Tags are read either as JSON
 * objects carrying an "Id" property or as plain strings beginning with the conditional-field
 * marker, and ParseIdOnTag turns both forms into an id string. SelectContentControl moves the
 * active window's view to the header, footer or main text before selecting a control's range.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Remoting.Contexts;
using Word = Microsoft.Office.Interop.Word;
using Newtonsoft.Json.Linq;

namespace ElriZa.Content.Interop
{
    public class ContentControlUtils
    {
        /// <summary>
        /// Matched anywhere inside a tag by IsLeapContentControl through Contains, not only as a
        /// prefix.
        /// </summary>
        const string ALBEREL_TAG = "/LEAP";
        /// <summary>
        /// ParseIdOnTag and IsConditionalField require the tag to start with this marker, while
        /// IsLeapContentControl and IsLeapConditionalFieldContentControl accept it anywhere in the
        /// tag.
        /// </summary>
        public const string CONDITIONALFIELD_TAG = "LEAPConditionalField";

        public static IList<Word.ContentControl> GetAllContentControls(Word.Document wordDocument)
        {
            #region args
            if (wordDocument == null) throw new ArgumentNullException(nameof(wordDocument));
            #endregion

            return GetFilteredContentControls(wordDocument, ContentControlFilter.None);
        }


        public static IList<Word.ContentControl> GetAllLEAPContentControls(Word.Document wordDocument)
        {
            #region args
            if (wordDocument == null) throw new ArgumentNullException(nameof(wordDocument));
            #endregion

            return GetFilteredContentControls(wordDocument, ContentControlFilter.AlbeRels);
        }

        public static IList<Word.ContentControl> GetAllLEAPConditionalFieldContentControls(Word.Document wordDocument)
        {
            #region args
            if (wordDocument == null) throw new ArgumentNullException(nameof(wordDocument));
            #endregion

            return GetFilteredContentControls(wordDocument, ContentControlFilter.LeapConditionalFields);
        }


        #region Private Methods

        /// <summary>
        /// StoryRanges yields only the first range of each story type, so the inner loop follows
        /// NextStoryRange to reach the rest, such as the headers of later sections. Controls are
        /// collected in walk order and are not deduplicated.
        /// </summary>
        private static IList<Word.ContentControl> GetFilteredContentControls(Microsoft.Office.Interop.Word.Document wordDocument, ContentControlFilter filter)
        {
            #region args
            if (wordDocument == null) throw new ArgumentNullException(nameof(wordDocument));
            #endregion

            var result = new List<Word.ContentControl>();

            foreach (Word.Range storyRange in wordDocument.StoryRanges)
            {
                // The foreach variable is read-only in C#, so a separate local is needed to step
                // along the NextStoryRange chain.
                var range = storyRange;

                do
                {
                    // A COMException while enumerating one range drops that range's remaining
                    // controls, keeps those already added and moves on to the next range, so one
                    // failing story does not end the whole walk.
                    try
                    {
                        foreach (Word.ContentControl contentControl in range.ContentControls)
                        {
                            switch (filter)
                            {
                                case ContentControlFilter.AlbeRels:
                                    if (IsLeapContentControl(contentControl))
                                        result.Add(contentControl);
                                    break;

                                case ContentControlFilter.LeapConditionalFields:
                                    if (IsLeapConditionalFieldContentControl(contentControl))
                                        result.Add(contentControl);
                                    break;

                                default:
                                    result.Add(contentControl);
                                    break;
                            }
                        }
                    }
                    catch (System.Runtime.InteropServices.COMException)
                    {
                    }

                    // The loop ends when NextStoryRange returns null, which marks the end of that
                    // story's chain.
                    range = range.NextStoryRange;
                } while (range != null);
            }

            return result;
        }

        /// <summary>
        /// Runs a full unfiltered walk only to count the result.
        /// </summary>
        public static int GetContentControlsCount(Word.Document wordDocument)
        {
            IList<Word.ContentControl> contentControls = GetAllContentControls(wordDocument);
            return contentControls.Count;
        }

        /// <summary>
        /// Returns a JObject only when the trimmed tag starts with "{" and parses; blank, non-JSON
        /// or malformed tags all give null, because parse errors are caught.
        /// </summary>
        public static JObject ParseContentControlTag(string tag)
        {
            if (!string.IsNullOrWhiteSpace(tag))
            {
                try
                {
                    tag = tag.Trim();
                    if (tag.StartsWith("{"))
                        return JObject.Parse(tag);
                }
                catch (Exception)
                {
                }
            }
            return null;
        }

        /// <summary>
        /// For JSON tags the "Id" token is turned into a string, so a string Id comes back without
        /// quotes. For marker tags one separator character after the marker is skipped, so
        /// "LEAPConditionalField:42" gives "42". A tag that is exactly the marker makes Substring
        /// throw, which is caught, and the method returns an empty string, as it does for a blank
        /// or unmatched tag.
        /// </summary>
        public static string ParseIdOnTag(string tag)
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(tag))
                {
                    tag = tag.Trim();
                    if (tag.StartsWith("{"))
                    {
                        var jtoken = JObject.Parse(tag).GetValue("Id");
                        if (null != jtoken) return jtoken.ToString();
                    }
                    else if (tag.StartsWith(CONDITIONALFIELD_TAG))
                    {
                        return tag.Substring(CONDITIONALFIELD_TAG.Length + 1);
                    }
                }
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        /// <summary>
        /// Stricter than IsLeapConditionalFieldContentControl: the control must be rich text and
        /// the marker must be a prefix, not just present somewhere in the tag.
        /// </summary>
        public static bool IsConditionalField(Word.ContentControl cc)
        {
            return cc.Type == Microsoft.Office.Interop.Word.WdContentControlType.wdContentControlRichText
                && cc.Tag != null
                && cc.Tag.StartsWith(CONDITIONALFIELD_TAG);
        }

        #endregion

        /// <summary>
        /// Returns distinct, non-blank ids in walk order; the List.Contains check makes
        /// deduplication quadratic in the number of controls.
        /// </summary>
        public static List<string> GetContentControlIds(Word.Document wordDocument)
        {
            IList<Word.ContentControl> contentControls = GetAllContentControls(wordDocument);

            List<String> ids = new List<string>();

            foreach (Microsoft.Office.Interop.Word.ContentControl cc in contentControls)
            {
                var id = ParseIdOnTag(cc.Tag);
                if (!string.IsNullOrWhiteSpace(id) && !ids.Contains(id)) ids.Add(id);
            }

            return ids;
        }

        /// <summary>
        /// Compares with ordinal string equality and returns the first match in story-walk order,
        /// or null when none matches.
        /// </summary>
        public static Microsoft.Office.Interop.Word.ContentControl GetContentControlByTag(Word.Document wordDocument, string tag)
        {
            IList<Word.ContentControl> currList = GetAllContentControls(wordDocument);
            foreach (Microsoft.Office.Interop.Word.ContentControl Item in currList)
            {
                if (Item.Tag == tag)
                {
                    return Item;
                }
            }
            return null;
        }

        /// <summary>
        /// Despite the name, returns parsed ids rather than controls, and unlike
        /// GetContentControlIds it keeps duplicate ids.
        /// </summary>
        public static List<String> GetContentControlByType(Microsoft.Office.Interop.Word.Document wordDocument, Microsoft.Office.Interop.Word.WdContentControlType contentControlType)
        {
            List<String> typeIds = new List<String>();

            IList<Word.ContentControl> contentControls = GetAllContentControls(wordDocument);
            foreach (Microsoft.Office.Interop.Word.ContentControl cc in contentControls)
            {
                if (cc.Type == contentControlType && cc.Tag != null)
                {
                    var id = ParseIdOnTag(cc.Tag);
                    if (!string.IsNullOrWhiteSpace(id))
                        typeIds.Add(id);
                }
            }
            return typeIds;
        }

        /// <summary>
        /// Filters the unfiltered walk by type, so repeating sections in headers and footers are
        /// included.
        /// </summary>
        public static IList<Word.ContentControl> GetRepeatingSectionContentControls(Word.Document wordDocument)
        {
            IList<Word.ContentControl> contentControls = GetAllContentControls(wordDocument);
            List<Word.ContentControl> repeatingSectionContentControls = new List<Word.ContentControl>();

            foreach (Microsoft.Office.Interop.Word.ContentControl cc in contentControls)
            {
                if (cc.Type == Word.WdContentControlType.wdContentControlRepeatingSection)
                    repeatingSectionContentControls.Add(cc);
            }

            return repeatingSectionContentControls;
        }

        /// <summary>
        /// Repeats the story walk of GetFilteredContentControls, including its COMException
        /// handling, but keeps only controls whose XMLMapping reports that they are not mapped.
        /// </summary>
        public static IList<Word.ContentControl> GetAllUnboundContentControls(Word.Document wordDocument)
        {
            #region args
            if (wordDocument == null) throw new ArgumentNullException(nameof(wordDocument));
            #endregion

            var result = new List<Word.ContentControl>();

            foreach (Word.Range storyRange in wordDocument.StoryRanges)
            {
                var range = storyRange;

                do
                {
                    try
                    {
                        foreach (Word.ContentControl contentControl in range.ContentControls)
                        {
                            if (!contentControl.XMLMapping.IsMapped)
                                result.Add(contentControl);
                        }
                    }
                    catch (System.Runtime.InteropServices.COMException)
                    {
                    }

                    range = range.NextStoryRange;
                } while (range != null);
            }

            return result;
        }

        /// <summary>
        /// For a header or footer control the window is scrolled there first. SeekView is changed
        /// only when the document has no protection, so in a protected document the view is left as
        /// it is before the range is selected.
        /// </summary>
        public static void SelectContentControl(Word.Document wordDocument, Word.ContentControl field)
        {
            var activeWindow = wordDocument.Application.ActiveWindow;
            var docRange = field.Range;

            if (IsInHeader(docRange))
            {
                activeWindow.ScrollIntoView(docRange);
                if (wordDocument.ProtectionType == Word.WdProtectionType.wdNoProtection)
                    activeWindow.ActivePane.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekCurrentPageHeader;
            }
            else if (IsInFooter(docRange))
            {
                activeWindow.ScrollIntoView(docRange);
                if (wordDocument.ProtectionType == Word.WdProtectionType.wdNoProtection)
                    activeWindow.ActivePane.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekCurrentPageFooter;
            }
            else if (wordDocument.ProtectionType == Word.WdProtectionType.wdNoProtection)
            {
                activeWindow.ActivePane.View.SeekView = Microsoft.Office.Interop.Word.WdSeekView.wdSeekMainDocument;
            }

            // Runs on every branch, so the control is selected whether or not the view could be
            // switched.
            docRange.Select();
        }

        /// <summary>
        /// Covers the primary, first-page and even-page header stories; any other non-header story,
        /// such as footnotes, falls through to the main-document branch of SelectContentControl.
        /// </summary>
        private static bool IsInHeader(Microsoft.Office.Interop.Word.Range range)
        {
            return range.StoryType == Word.WdStoryType.wdPrimaryHeaderStory 
                || range.StoryType == Word.WdStoryType.wdFirstPageHeaderStory 
                || range.StoryType == Word.WdStoryType.wdEvenPagesHeaderStory;
        }

        /// <summary>
        /// Footer counterpart of IsInHeader, with the same three variants.
        /// </summary>
        private static bool IsInFooter(Microsoft.Office.Interop.Word.Range range)
        {
            return range.StoryType == Word.WdStoryType.wdPrimaryFooterStory 
                || range.StoryType == Word.WdStoryType.wdFirstPageFooterStory 
                || range.StoryType == Word.WdStoryType.wdEvenPagesFooterStory;
        }

        /// <summary>
        /// Because either marker qualifies, every control matched by
        /// IsLeapConditionalFieldContentControl is also matched here.
        /// </summary>
        public static bool IsLeapContentControl(Word.ContentControl cc)
        {
            return cc.Tag != null && (cc.Tag.Contains(ALBEREL_TAG) || cc.Tag.Contains(CONDITIONALFIELD_TAG));
        }

        public static bool IsLeapConditionalFieldContentControl(Word.ContentControl cc)
        {
            return cc.Tag != null && cc.Tag.Contains(CONDITIONALFIELD_TAG);
        }

        /// <summary>
        /// Chooses the test GetFilteredContentControls applies; None keeps every control through
        /// the default branch.
        /// </summary>
        private enum ContentControlFilter
        {
            None,
            AlbeRels,
            LeapConditionalFields,
        }
    }
}
