using System.Linq;

namespace ElriZa.Robin.Common.JSPaths
{
    /// <summary>
    /// Reads a relative js path of a child table field, for example
    /// "x.matterList[0].personList[2].name": parent js name "matter", file order 1 (the index is
    /// zero-based, the file order one-based), child js name "person", child index 2 and property
    /// "name".
    /// </summary>
    public class RelativeJsPathParser
    {
        /// <summary>
        /// Needs at least four dot-separated segments, and the first is ignored. A segment without
        /// "List" or a bracketed integer throws.
        /// </summary>
        public RelativeJsPathParser(string jspath)
        {
            var segments = jspath.Split('.');
            JsName1 = segments[1].Substring(0, segments[1].IndexOf("List"));
            FileOrder = int.Parse(segments[1].Substring(segments[1].IndexOf("[") + 1).TrimEnd(']')) + 1;
            JsName2 = segments[2].Substring(0, segments[2].IndexOf("List"));
            ChildIndex = int.Parse(segments[2].Substring(segments[2].IndexOf("[") + 1).TrimEnd(']'));
            PropertyName = segments[3];
        }

        public string JsName1 { get; }

        public int FileOrder { get; }

        public string JsName2 { get; }

        public int ChildIndex { get; }

        public string PropertyName { get; }

        /// <summary>
        /// A path counts as relative only with more than one "[" and a third segment other than
        /// "personList[0]".
        /// </summary>
        public static bool IsRelative(string jspath)
        {
            if (string.IsNullOrEmpty(jspath))
            {
                return false;
            }

            if (jspath.Count(a => a == '[') > 1)
            {
                var split = jspath.Split('.');
                if (split.Length > 2 && split[2] != "personList[0]")
                {
                    return true;
                }
            }

            return false;
        }
    }
}
