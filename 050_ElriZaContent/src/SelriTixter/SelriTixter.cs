/*
 * Formats a raw value with a format string whose first character picks the formatter, and replaces
 * page and line-break characters in text with newlines.
 */
using TextFormatUtils = ElriZa.Content.SelriTixter.formatters.TextFormatUtils;
using System;

namespace ElriZa.Content.SelriTixter
{
    public class SelriTixter : ISelriTixter
    {
        private readonly string _culture;

        public SelriTixter(string culture)
        {
            _culture = culture;
        }
        public string GetFormattedValue(string rawValue, string formatString, string currencySymbol = "")
        {
            IFieldFormatter formatter = FieldFormatterFactory.CreateFieldFormatter(formatString, _culture);
            // With a euro currency, a pound sign in a number format is swapped, so "!£#,##0.00" is
            // applied as "€#,##0.00".
            if (formatter.GetType() == typeof(NumberFieldFormatter) && currencySymbol == "€")
            {
                formatString = formatString.Replace("£", "€");
            }

            string innerFormatString = FieldFormatterFactory.GetFormatStringWithoutFormatCode(formatString);
            return formatter.GetFormattedValue(rawValue, innerFormatString);
        }

        public string CleanUpValue(string value)
        {
            return value?.Replace("\v", Environment.NewLine).Replace("\\u000b", Environment.NewLine).Replace("\f", Environment.NewLine) ?? string.Empty;
        }
    }
}
