/*
 * Converts text switches like "\* Upper \* MERGEFORMAT" into a lowercase star-separated form,
 * dropping mergeformat. Switches that mention cardtext or dollartext give an empty string here.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Content.SelriTixter.converters
{
    public class TextSwitchConverter : ISwitchConverter
    {
        public bool CanConvert(string mergeFieldSwitch)
        {
            if (mergeFieldSwitch.StartsWith("\\*") && !mergeFieldSwitch.ToLower().Contains("cardtext") && !mergeFieldSwitch.ToLower().Contains("dollartext"))
                return true;

            return false;
        }

        public string Convert(string mergeFieldSwitch)
        {
            var converted = string.Empty;
            if (CanConvert(mergeFieldSwitch))
            {
                var splitters = new[] { "\\*" };
                var unsplit = mergeFieldSwitch.ToLower();
                // Example: "\* Upper \* MERGEFORMAT" lowercases and splits into "upper" and
                // "mergeformat", the empty text before the first "\*" having been dropped.
                var split = unsplit.Split(splitters, StringSplitOptions.RemoveEmptyEntries).Select(f => f.Trim()).ToList();
                split.Remove("mergeformat");
                // Continuing the example, this gives "*upper"; two switches such as upper and
                // firstcap give "*upper *firstcap".
                converted = "*" + string.Join(" *", split);
            }
            return converted;
        }
    }
}
