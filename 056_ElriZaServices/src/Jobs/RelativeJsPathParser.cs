using System;
using System.Linq;

namespace ElriZa.Services.Jobs
{
    public class RelativeJsPathParser
    {
        /// <summary>
        /// Expects at least four dot-separated segments, with "List" in the second and third, or
        /// Substring throws. For example "Org.MattersList[0].EventsList[2].Title" gives JsName1
        /// "Matters", FileOrder 1, JsName2 "Events", ChildIndex 2 and PropertyName "Title".
        /// </summary>
        public RelativeJsPathParser(string jspath)
        {
            // JSPath sample: Org.Matters[0].Persons.List[1].DisplayName
            var cut = jspath.Split('.');

            JsName1 = cut[1].Substring(0, cut[1].IndexOf("List"));
            FileOrder = Convert.ToInt32(cut[1].Substring(cut[1].IndexOf('[') + 1).TrimEnd(']')) + 1; // +1 since a Leap file numbering starts at 1
            JsName2 = cut[2].Substring(0, cut[2].IndexOf("List"));

            // ChildIndex stays 0 when the third segment has no "List[" index.
            if (cut[2].Contains("List[")) // e.g. LstEvents.List[1]
                ChildIndex = int.Parse(cut[2].Substring(cut[2].IndexOf("[") + 1).TrimEnd(']'));

            PropertyName = cut[3];
        }

        public string JsName1 { get; }
        public int FileOrder { get; }
        public string JsName2 { get; }
        public int ChildIndex { get; }
        public string PropertyName { get; }
        public static bool IsRelative(string jspath)
        {
            if (string.IsNullOrEmpty(jspath))
            {
                return false;
            }

            // Relative only when a path has at least two indexers and its third segment is not
            // "personList[0]".
            if (jspath.Count(a => a == '[') > 1)      // returns true if there is more than one pair of [] square brackets
            {
                var cut = jspath.Split('.');
                if (cut.Length > 2 && cut[2] != "personList[0]") // personList is use for all side event templates when we want to print client information.
                return true;
            }
            return false;
        }
    }
}
