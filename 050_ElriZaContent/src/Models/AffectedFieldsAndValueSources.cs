using System.Collections.Generic;

namespace ElriZa.Content.Models
{
    /// <summary>
    /// Collects the groups, fields and value sources affected by a change, together with the
    /// jsPaths they use.
    /// </summary>
    public class AffectedFieldsAndValueSources
    {
        public List<LeapAskGroup> Groups { get; set; } = new List<LeapAskGroup>();
        public List<IField> Fields { get; set; } = new List<IField>();
        public List<IValueSource> ValueSources { get; set; } = new List<IValueSource>();
        public List<string> JsPaths { get; set; } = new List<string>();   // a clean list of all jspaths used in fields and valueSources for easier use
    }
}
