/*
 * Holds format settings for one region and currency: its culture and its field formats, which are
 * an empty list by default.
 */
using System.Collections.Generic;

namespace ElriZa.Content.SelriTixter
{
    public class RegionFormats
    {
        public string region { get; set; }

        public string currency { get; set; }

        public string culture { get; set; }

        public IList<FieldFormat> fieldFormats { get; set; } = new List<FieldFormat>();
    }
}
