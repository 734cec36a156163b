/*
 * Turns a merge field switch into a format string by trying the date, text and number converters
 * in that order and returning the first non-empty result. An empty switch, or one that no
 * converter recognises, gives an empty string.
 */
using ElriZa.Content.SelriTixter.converters;
using System;
using System.Collections.Generic;

namespace ElriZa.Content.SelriTixter
{
    public class SelriTixConverterService : ISelriTixConverterService
    {
        private IList<ISwitchConverter> _converters = new List<ISwitchConverter>();

        public SelriTixConverterService()
        {
            _converters.Add(new DateSwitchConverter());
            _converters.Add(new TextSwitchConverter());
            _converters.Add(new NumberSwitchConverter());
        }

        public string ConvertMergeFieldSwitchToFormatString(string mergeFieldSwitch)
        {
            if (mergeFieldSwitch != string.Empty)
            {
                foreach (var c in _converters)
                {
                    var result = c.Convert(mergeFieldSwitch);
                    if (result != string.Empty) return result;
                }
            }
            return string.Empty;
        }
    }
}
