/*
 * Chooses a formatter from the first character of a format string: * for text, ! for number, @ for
 * date and ^ for boolean. Anything else, including an empty string, gets the pass-through
 * formatter. GetFormatStringWithoutFormatCode drops that first character, so "!#,##0" becomes
 * "#,##0", and a string of one character or less becomes empty.
 */
namespace ElriZa.Content.SelriTixter
{
    public class FieldFormatterFactory
    {
        public static IFieldFormatter CreateFieldFormatter(string formatString, string culture)
        {
            string formatType = string.Empty;
            if (formatString.Length > 0) formatType = formatString.Substring(0, 1);
            switch (formatType)
            {
                case "*":
                    return new TextFieldFormatter();
                case "!":
                    return new NumberFieldFormatter();
                case "@":
                    return new DateFieldFormatter(culture);
                case "^":
                    return new BooleanFieldFormatter();
                default:
                    return new OtherFieldFormatter();
            }
        }

        public static string GetFormatStringWithoutFormatCode(string formatString)
        {
            string newFormatString = string.Empty;
            if (formatString.Length > 1) newFormatString = formatString.Substring(1);
            return newFormatString;
        }
    }
}
