/*
 * Helpers for merge field switch text: one cuts off text switches, the other builds a "~"-joined
 * suffix of text format keywords.
 */
namespace ElriZa.Content.SelriTixter.converters
{
    public class TextSwitchUtils
    {
        public static string RemoveTextSwitches(string mergeFieldSwitch)
        {
            if (mergeFieldSwitch.Contains("*"))
            {
                // Keeps everything before the first "*", trimmed; e.g. "\# 0 \* upper" gives "\# 0
                // \", with the backslash kept.
                return mergeFieldSwitch.Substring(0, mergeFieldSwitch.IndexOf("*")).Trim();
            }
            return mergeFieldSwitch;
        }

        public static string GetTextFormatString(string mergeFieldSwitch)
        {
            string additionalFormatting = string.Empty;
            // Each keyword is checked on its own, and suffixes are added in the fixed order
            // ordinal, upper, lower, firstcap; e.g. "cardtext \* upper \* ordinal" gives
            // "~ordinal~upper".
            if (mergeFieldSwitch.ToLower().Contains("ordinal"))
            {
                additionalFormatting += "~ordinal";
            }
            if (mergeFieldSwitch.ToLower().Contains("upper"))
            {
                additionalFormatting += "~upper";
            }
            if (mergeFieldSwitch.ToLower().Contains("lower"))
            {
                additionalFormatting += "~lower";
            }
            if (mergeFieldSwitch.ToLower().Contains("firstcap"))
            {
                additionalFormatting += "~firstcap";
            }
            // With no keyword present the result is empty, so callers get the bare keyword.
            return additionalFormatting;
        }
    }
}
