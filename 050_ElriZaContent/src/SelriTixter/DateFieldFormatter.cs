/*
 * Parses a date in a given culture and renders it with a custom format, optionally with an ordinal
 * day and with a case style taken from the part after "~". Any failure returns the raw value
 * unchanged.
 */
using ElriZa.Utilities.Extensions;
using System;
using System.Globalization;
using TextFormatUtils = ElriZa.Content.SelriTixter.formatters.TextFormatUtils;
namespace ElriZa.Content.SelriTixter
{
    public class DateFieldFormatter : IFieldFormatter
    {
        private readonly CultureInfo _culture;

        public DateFieldFormatter(string culture)
        {
            _culture = CultureInfo.GetCultureInfo(culture);
        }
        public string GetFormattedValue(string rawValue, string origFormatString)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(rawValue)) return string.Empty;

                string formatString = origFormatString;
                bool ordinal = false;
                if (formatString.ToLower().Contains("~ordinal"))
                {
                    ordinal = true;
                    formatString = formatString.Substring(0, formatString.IndexOf("~")).Trim();
                }

                var d = Convert.ToDateTime(rawValue, _culture);

                formatString = TextFormatUtils.RemoveTextFormat(formatString);
                
                // The trailing space stops a one-letter format such as "d" from being read by .NET
                // as a standard format, and Trim removes it afterwards.
                formatString += " ";

                string formatedDate = string.Empty;
                if (ordinal)
                {
                    // "day of" is hidden as aa first so that its d is not turned into the day
                    // placeholder. The placeholder x is then replaced by the day number passed
                    // through DisplayWithSuffix.
                    formatString = formatString.Replace("day of", "aa");
                    formatString = formatString.Replace("d", "x");
                    formatedDate = d.ToString(formatString, _culture);
                    formatedDate = formatedDate.Replace("aa", "day of");
                    formatedDate = formatedDate.Replace("x", d.Day.DisplayWithSuffix());
                }
                else
                {
                    formatedDate = d.ToString(formatString, _culture);
                }
                
                formatedDate = formatedDate.Trim();

                // Case codes are read from the untouched format string, because they were cut off
                // the working copy above.
                return TextFormatUtils.FormatCase(formatedDate, origFormatString);
            }
            catch (Exception)
            {
                return rawValue;
            }

        }
    }
}
