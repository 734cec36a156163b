/*
 * Holds one API address and a string-keyed dictionary of further API addresses; both stay null
 * until bound.
 */
using System.Collections.Generic;

namespace ElriZa.Core.Config
{
    public class DocBuilderOptions
    {
        public string ApiUri { get; set; }
        public Dictionary<string, string> ApiUris { get; set; }
    }
}
