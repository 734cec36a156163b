/*
 * Root object of the format JSON, holding a list of per-region format sets.
 */
using System.Collections.Generic;

namespace ElriZa.Content.SelriTixter
{
    public class Formats
    {
        public IList<RegionFormats> regionformats { get; set; }
    }

    
}
