/*
 * Converts a merge field date switch such as \@ "dd MMMM YYYY" into an @-prefixed date format
 * string for the field formatters, carrying over any text case switch. Switches that are not date
 * switches give an empty string.
 */
using System;
namespace ElriZa.Content.SelriTixter.converters
{
    public class DateSwitchConverter : ISwitchConverter
    {
        public bool CanConvert(string mergeFieldSwitch)
        {
            if (mergeFieldSwitch.StartsWith("\\@"))
                return true;
            else
                return false;
        }

        public string Convert(string mergeFieldSwitch)
        {
            var result = string.Empty;

            if (CanConvert(mergeFieldSwitch))
            {
                result = mergeFieldSwitch.Substring(2).Trim();

                bool quotedString = false;
                // A quoted picture is taken from between its quotes when they enclose at least one
                // character. An unclosed quote counts only if no further backslash switch follows
                // it.
                int startQuote = result.IndexOf("\"");
                if (startQuote >= 0)
                {
                    int endQuote = result.IndexOf("\"", startQuote + 1);
                    if (endQuote >= 0 && endQuote > startQuote + 1)
                    {
                        result = result.Substring(startQuote + 1, endQuote - (startQuote + 1));
                        quotedString = true;
                    }
                    else if (endQuote == -1 && result.IndexOf("\\") == -1)
                    {
                        result = result.Substring(startQuote + 1);
                        quotedString = true;
                    }
                }

                result = result.Replace("\"", string.Empty);

                // Without quotes the picture ends at the first space, so \@ dd/MM/yyyy \* Upper
                // keeps only dd/MM/yyyy.
                if (!quotedString)
                {
                    int space = result.IndexOf(" ");
                    if (space >= 0)
                    {
                        result = result.Substring(0, space);
                    }
                }

                // For "dd MMMM YYYY" the result ends as @dd MMMM yyyy plus any text code, because
                // .NET custom date formats recognise y and d only in lowercase.
                result = "@" + result;

                //strip slashes
                result = result.Replace("\\", string.Empty);

                //Remove text format code
                result = TextSwitchUtils.RemoveTextSwitches(result);

                //Add text format code if required
                result += TextSwitchUtils.GetTextFormatString(mergeFieldSwitch);

                //Case switch conversion
                result = result.Replace("Y", "y").Replace("D", "d");
            }
            return result;
        }
    }
}
