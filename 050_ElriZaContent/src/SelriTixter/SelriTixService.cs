/*
 * Loads the field formats for one region from embedded JSON when it is constructed, then answers
 * queries against that set. The queries return formats of a type for display, the format matching
 * a format string or merge field switch, the culture, and the currency symbol. Date formats get a
 * preview of today's date written into their description.
 */
using ElriZa.Content.SelriTixter.converters;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;

namespace ElriZa.Content.SelriTixter
{
    public class SelriTixService : ISelriTixService
    {
        private RegionFormats _regionFormats;
        private IList<ISwitchConverter> _converters = new List<ISwitchConverter>();

        public SelriTixService(string region, string currencyCode = "default")
        {
            _regionFormats = GetRegionFormats(region, currencyCode);
        }

        /// <summary>
        /// Turns the executing assembly's code-base URI into a local directory path, unescaping
        /// characters such as %20.
        /// </summary>
        public static string AssemblyDirectory
        {
            get
            {
                string codeBase = Assembly.GetExecutingAssembly().CodeBase;
                UriBuilder uri = new UriBuilder(codeBase);
                string path = Uri.UnescapeDataString(uri.Path);
                return Path.GetDirectoryName(path);
            }
        }

        private static string BytesToStringConverted(byte[] bytes)
        {
            using (var stream = new MemoryStream(bytes))
            {
                using (var streamReader = new StreamReader(stream))
                {
                    return streamReader.ReadToEnd();
                }
            }
        }

        /// <summary>
        /// Picks the first entry matching both region and currency, then falls back to region
        /// alone. With no match, or no JSON, it returns an empty RegionFormats with no formats and
        /// a null culture.
        /// </summary>
        private RegionFormats GetRegionFormats(string region, string currencyCode)
        {
            Formats regions = JsonConvert.DeserializeObject<Formats>(EmbeddedResourceFilesService.FieldFormats);

            if (regions != null)
            {
                var enumerable = regions.regionformats.Where(f => f.region == region && f.currency == currencyCode);

                if (enumerable.Count() == 0)
                {
                    enumerable = regions.regionformats.Where(f => f.region == region);
                }

                RegionFormats regionFormat = enumerable.FirstOrDefault();

                if (regionFormat != null)

                    return regionFormat;
            }

            return new RegionFormats();
        }

        public IList<FieldFormat> GetFieldFormatsByType(string formatType)
        {
            // Types are compared with the lowercased argument, so stored format types must be
            // lowercase to be found.
            var formats = _regionFormats.fieldFormats.Where(f => f.formatType == formatType.ToLower()).ToList();

            // Every type except boolean gets the Unformatted entry at the front.
            if (formatType.ToLower() != "boolean") formats.Insert(0, new NoFormatFieldFormat());

            foreach (var format in formats)
            {
                if (format.formatType == "date")
                {
                    var dateTimeFormat = new CultureInfo(_regionFormats.culture, false).DateTimeFormat;
                    var dateFieldFormatter = new DateFieldFormatter(_regionFormats.culture);
                    // Today's date is written in the region's short date pattern so that
                    // DateFieldFormatter, which parses with the same culture, can read it back.
                    // The leading @ is trimmed because that formatter expects the format without
                    // its code.
                    var rawDateAsArg = DateTime.Now.Date.ToString(dateTimeFormat.ShortDatePattern);
                    var formatStringForDate = format.formatString.TrimStart(new char[] { '@' });
                    var dateText = dateFieldFormatter.GetFormattedValue(rawDateAsArg, formatStringForDate);
                    // The description is changed on the stored FieldFormat object itself, so after
                    // the first call it no longer contains {DATE}.
                    format.description = format.description.Replace("{DATE}", dateText);
                }
            }

            IList<FieldFormat> list = formats.ToList();
            return list;
        }

        public FieldFormat GetFieldFormatsByFormatString(string formatString)
        {
            // A null or empty string, or a string that matches neither field, gives null.
            if (!string.IsNullOrEmpty(formatString))
            {
                var format = _regionFormats.fieldFormats.Where(f => f.formatString == formatString || f.mergeFieldFormatString == formatString).FirstOrDefault();
                return format;
            }
            return null;
        }

        public string GetCultureString()
        {
            return _regionFormats.culture;
        }

        public string GetCurrencySymbol()
        {
            // AUD, USD and CAD all map to $, and any other or missing currency gives an empty
            // string.
            switch (_regionFormats.currency)
            {
                case "AUD":
                case "USD":
                case "CAD":
                    return "$";
                case "GBP":
                    return "£";
                case "EUR":
                    return "€";
                default:
                    return string.Empty;
            }
        }
    }
}
