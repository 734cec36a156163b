/*
 * Finds the repeating-section content control that a Word range belongs to and reads its JSON tag.
 * Find first checks the range's own parent control. Failing that, when the range touches a table,
 * it looks in the row at the end of the range in the range's first table. It accepts a repeating
 * section there only if the range lies inside it, and then marks the result as a repeated table
 * row. For either kind of hit, a tag whose type is LEAPTableField supplies the mapping and Id; any
 * other tag, including a missing or unparsable one, sets NeedToSetProperties instead.
 */
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json.Linq;
using System;

namespace ElriZa.Services.ContentControls
{
    public class RepeatingSectionFinder
    {
        private readonly Logging.ILogger _logger;

        public RepeatingSectionFinder()
        {
            _logger = Logging.LoggerFactory.Create<RepeatingSectionFinder>();
        }

        public FindRepeatingSectionResult Find(Range oRange)
        {
            FindRepeatingSectionResult findRepeatingSectionResult = new FindRepeatingSectionResult();
            // Checked first, so a range already inside a repeating section never triggers the
            // table-row lookup and gets RepeatTableRow false.
            if (oRange.ParentContentControl != null && oRange.ParentContentControl.Type == WdContentControlType.wdContentControlRepeatingSection)
            {
                findRepeatingSectionResult.RepeatingSection = oRange.ParentContentControl;
                findRepeatingSectionResult.IsFound = true;
                findRepeatingSectionResult.RepeatTableRow = false;
                if (IsTableField(oRange.ParentContentControl.Tag))
                {
                    findRepeatingSectionResult.NeedToSetProperties = false;
                    findRepeatingSectionResult.Mapping = ReadProperty(findRepeatingSectionResult.RepeatingSection.Tag, "mapping");
                    findRepeatingSectionResult.Id = ReadProperty(findRepeatingSectionResult.RepeatingSection.Tag, "Id");
                }
                else
                {
                    findRepeatingSectionResult.NeedToSetProperties = true;
                }
                return findRepeatingSectionResult;
            }
            if (oRange.Tables.Count > 0)
            {
                ContentControl contentControl = FindRepeatingSection(oRange);
                // InRange is true only when oRange lies within the control's range, so a section
                // elsewhere in the row is ignored.
                if (contentControl != null && oRange.InRange(contentControl.Range))
                {
                    findRepeatingSectionResult.RepeatingSection = contentControl;
                    findRepeatingSectionResult.IsFound = true;
                    findRepeatingSectionResult.RepeatTableRow = true;
                    if (IsTableField(contentControl.Tag))
                    {
                        findRepeatingSectionResult.NeedToSetProperties = false;
                        findRepeatingSectionResult.Mapping = ReadProperty(findRepeatingSectionResult.RepeatingSection.Tag, "mapping");
                        findRepeatingSectionResult.Id = ReadProperty(findRepeatingSectionResult.RepeatingSection.Tag, "Id");
                    }
                    else
                    {
                        findRepeatingSectionResult.NeedToSetProperties = true;
                    }
                    return findRepeatingSectionResult;
                }
            }
            // When no section is found, the caller gets a result with no control that asks for
            // properties to be set.
            findRepeatingSectionResult.RepeatingSection = null;
            findRepeatingSectionResult.IsFound = false;
            findRepeatingSectionResult.NeedToSetProperties = true;
            findRepeatingSectionResult.RepeatTableRow = false;
            return findRepeatingSectionResult;
        }

        /// <summary>
        /// Errors from the Word calls, such as a range with no usable row number, are logged and
        /// give null.
        /// </summary>
        private ContentControl FindRepeatingSection(Range oRange)
        {
            try
            {
                int wdEndOfRangeRowNumber = oRange.Information[WdInformation.wdEndOfRangeRowNumber];
                foreach (ContentControl item in oRange.Tables[1].Rows[wdEndOfRangeRowNumber].Range.ContentControls)
                {
                    if (item.Type == WdContentControlType.wdContentControlRepeatingSection)
                    {
                        return item;
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return null;
        }

        private bool IsTableField(string tag)
        {
            bool flag = false;
            if (ReadProperty(tag, "type") == "LEAPTableField")
            {
                flag = true;
            }
            return flag;
        }

        /// <summary>
        /// Returns an empty string whenever the tag cannot be parsed, so IsTableField is false for
        /// such tags.
        /// </summary>
        private string ReadProperty(string tag, string propertyName)
        {
            string text = string.Empty;
            JObject jObject = ParseTag(tag);
            if (jObject != null)
            {
                JObjectReader jObjectReader = new JObjectReader();
                text = jObjectReader.ReadProperty(jObject, propertyName);
            }
            return text;
        }

        /// <summary>
        /// A blank tag returns null without logging; malformed JSON is logged and also returns
        /// null.
        /// </summary>
        private JObject ParseTag(string tag)
        {
            JObject result = null;
            if (!string.IsNullOrWhiteSpace(tag))
            {
                try
                {
                    result = JObject.Parse(tag);
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                }
            }
            return result;
        }
    }
}
