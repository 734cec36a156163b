/*
 * Applies one case style named by the whole format string: lower, upper, caps for title case,
 * firstcap to capitalise only the first letter, or sentence to lowercase and then capitalise the
 * first letter. Any other string leaves the value unchanged.
 */
using TextFormatUtils = ElriZa.Content.SelriTixter.formatters.TextFormatUtils;
namespace ElriZa.Content.SelriTixter
{
    public class TextFieldFormatter : IFieldFormatter
    {
        public string GetFormattedValue(string rawValue, string formatString)
        {
            switch (formatString)
            {
                case "lower":
                    return rawValue.ToLower();
                case "upper":
                    return rawValue.ToUpper();
                case "caps":
                    return TextFormatUtils.toTitleCase(rawValue);
                case "firstcap":
                    return TextFormatUtils.FirstLetterToUpper(rawValue);
                case "sentence":
                    return TextFormatUtils.FirstLetterToUpper(rawValue.ToLower());
                default:
                    return rawValue;
            }
        }
    }
}
