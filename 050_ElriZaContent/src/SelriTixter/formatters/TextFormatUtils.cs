/*
 * Provides shared case and format-string helpers for the field formatters.
 */
using System.Threading;

namespace ElriZa.Content.SelriTixter.formatters
{
    public class TextFormatUtils
    {
        /// <summary>
        /// Matches by substring in the order upper, lower, caps, firstcap, sentence, so the first
        /// code found wins; for example, "~upper" uppercases the value.
        /// </summary>
        public static string FormatCase(string value, string formatString)
        {
            if (formatString.Contains("upper")) return value.ToUpper();
            if (formatString.Contains("lower")) return value.ToLower();
            if (formatString.Contains("caps")) return toTitleCase(value);
            if (formatString.Contains("firstcap")) return FirstLetterToUpper(value);
            if (formatString.Contains("sentence")) return FirstLetterToUpper(value.ToLower());
            return value;
        }

        public static string toTitleCase(string str)
        {
            var textInfo = Thread.CurrentThread.CurrentCulture.TextInfo;
            // Lowercasing first is needed because ToTitleCase leaves all-caps words unchanged. The
            // current thread's culture decides the casing rules.
            return textInfo.ToTitleCase(str.ToLower());
        }

        public static string FirstLetterToUpper(string str)
        {
            // Null or empty input returns null.
            if (string.IsNullOrEmpty(str)) return null;
            if (str.Length == 1) return str.ToUpper();
            return char.ToUpper(str[0]) + str.Substring(1);
        }

        public static string RemoveTextFormat(string formatString)
        {
            // Keeps the text before the first ~, trimmed, so "dd MMMM ~upper" gives "dd MMMM".
            if (formatString.Contains("~"))
            {
                formatString = formatString.Substring(0, formatString.IndexOf("~")).Trim();
            }
            return formatString;
        }
    }
}
