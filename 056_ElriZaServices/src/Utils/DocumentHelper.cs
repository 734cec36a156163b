using System;
using Microsoft.Office.Interop.Word;

namespace ElriZa
{
    /// <summary>
    /// Word range helpers for fields that carry a LEAP tag in their field code.
    /// </summary>
    public static class DocumentHelper
    {
        /// <summary>
        /// A tag written into a field's code; the tag text is what GetTagCount looks for.
        /// </summary>
        public class LeapTag
        {
            public virtual string Tag => "LEAP";
        }

        /// <summary>
        /// How many times the tag's text stands in the field code (ignoring case).
        /// </summary>
        public static int GetTagCount<T>(this Field field) where T : LeapTag, new()
        {
            var tag = new T().Tag;
            var code = field.Code?.Text ?? string.Empty;
            var count = 0;
            for (var index = code.IndexOf(tag, StringComparison.OrdinalIgnoreCase); index >= 0;
                 index = code.IndexOf(tag, index + tag.Length, StringComparison.OrdinalIgnoreCase))
            {
                count++;
            }
            return count;
        }

        /// <summary>
        /// The whole field: from its opening brace (one before the code) to its closing brace
        /// (one after the result).
        /// </summary>
        public static Range LeapRange(this Field field)
        {
            var range = field.Code.Duplicate;
            range.SetRange(field.Code.Start - 1, field.Result.End + 1);
            return range;
        }

        public static Range LeapRange(this Paragraph paragraph)
        {
            return paragraph.Range;
        }
    }
}
