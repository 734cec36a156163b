/*
 * Formats a number given as text. A format containing # is applied as a .NET custom numeric format
 * in the invariant culture, while cardtext and dollartext spell the number in words with an
 * optional case style. Text that does not parse, a format that matches none of these, or any
 * failure returns the raw value.
 */
using ElriZa.Content.SelriTixter.formatters;
using ElriZa.Content.SelriTixter.formatters.NumberText;
using System;
using System.Globalization;
namespace ElriZa.Content.SelriTixter
{
    public class NumberFieldFormatter : IFieldFormatter
    {
        public string GetFormattedValue(string rawValue, string formatString)
        {
            try
            {
                if (decimal.TryParse(rawValue, out decimal number))
                {
                    // For example, 1234.5 with #,##0.00 gives 1,234.50.
                    if (formatString.Contains("#"))
                    {
                        return number.ToString(formatString, CultureInfo.InvariantCulture);
                    }
                    else if (formatString.Contains("cardtext"))
                    {
                        return GetCardTextValue(number, formatString);
                    }
                    else if (formatString.Contains("dollartext"))
                    {
                        return GetDollarTextValue(number, formatString);
                    }
                }
                return rawValue;
            }
            catch (Exception)
            {
                return rawValue;
            }
        }

        private string GetCardTextValue(decimal value, string formatString)
        {
            // Midpoints round away from zero, so 2.5 becomes 3 before it is spelled out.
            var nearestInteger = Convert.ToInt32(Math.Round(value, MidpointRounding.AwayFromZero));         
            return TextFormatUtils.FormatCase(nearestInteger.ToText(), formatString);
        }

        private string GetDollarTextValue(decimal value, string formatString)
        {
            // Math.Round to two places rounds midpoints to even, so 12.345 becomes 12.34. The
            // "0.00" text then splits into 12 and 34, giving the words for 12 followed by " and
            // 34/100".
            var nearestDecimal = Math.Round(value, 2);
            var parts = nearestDecimal.ToString("0.00", CultureInfo.InvariantCulture).Split(new char[] { '.' });
            var result = "";
            if (parts.Length != 0)
            {
                var dollar = Convert.ToInt32(parts[0]);
                result = dollar.ToText();
                if (parts.Length > 1)
                {
                    result = result + " and " + parts[1] + "/100";
                }
            }
            return TextFormatUtils.FormatCase(result, formatString);
        }
    }
}
