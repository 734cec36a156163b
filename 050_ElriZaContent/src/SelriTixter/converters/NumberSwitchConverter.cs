/*
 * Turns a numeric merge field switch such as "\# $,0.00" into a format string that starts with
 * "!". Switches that mention cardtext or dollartext become that keyword plus text format suffixes
 * from TextSwitchUtils. Backslashes are stripped from whatever is returned.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace ElriZa.Content.SelriTixter.converters
{
    public class NumberSwitchConverter : ISwitchConverter
    {
        public bool CanConvert(string mergeFieldSwitch)
        {
            // This works out to: the switch starts with "\#", or contains "cardtext", or contains
            // "dollartext". The test is case-sensitive, but Convert lowercases before calling it.
            if (!(!mergeFieldSwitch.StartsWith("\\#") && !mergeFieldSwitch.Contains("cardtext")) || mergeFieldSwitch.Contains("dollartext"))
                return true;

            return false;
        }

        public string Convert(string mergeFieldSwitch)
        {
            var converted = string.Empty;
            mergeFieldSwitch = mergeFieldSwitch.ToLower();
            if (CanConvert(mergeFieldSwitch))
            {                
                if(mergeFieldSwitch.Contains("cardtext"))
                {
                    // Example: "\* CardText \* Upper" lowercases, matches here, and ends as
                    // "!cardtext~upper".
                    converted = "cardtext" + TextSwitchUtils.GetTextFormatString(mergeFieldSwitch);
                }
                else if (mergeFieldSwitch.Contains("dollartext"))
                {
                    converted = "dollartext" + TextSwitchUtils.GetTextFormatString(mergeFieldSwitch);
                }
                else
                {
                    // Reaching here means the switch starts with "\#", so the first two characters
                    // are that prefix.
                    converted = mergeFieldSwitch.Substring(2);
                }
                converted = converted.Trim();
                // Example: "\# $,0.00" becomes "$,0.00"; the match puts "#" before the comma,
                // giving "$#,0.00", and finally "!$#,0.00".
                Regex regex = new Regex("^[\\$£€]?,");
                if (regex.IsMatch(converted))
                {
                    int index = converted.IndexOf(",");
                    converted = converted.Insert(index, "#");
                }
                if(converted.Contains(",."))
                    converted = converted.Replace(",.", ",#.");

                converted = "!" + converted;
            }
            // This also runs when CanConvert is false, and then returns an empty string.
            converted = converted.Replace("\\", string.Empty);
            return converted;
        }
    }
}
