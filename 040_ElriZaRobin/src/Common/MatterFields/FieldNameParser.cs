using System.Text.RegularExpressions;


namespace ElriZa.Robin.Common.MatterFields
{
    public class FieldNameParser
    {
        public static FieldNameParts Parse(string fieldName)
        {
            FieldNameParts parts = null;

            string tagPartPattern = @"(?:\[(?<tag>.+?)\]\s*)*";
            // The name must contain at least one character that is neither ( nor [, so "", "(x)"
            // or "[A]" on its own fail to match and Parse returns null.
            string namePartPattern = @"(?<name>[^\(\[]+)";
            string descriptionPartPattern = @"(?:\s*\((?<desc>.+?)\)\s*)*";
            string unmatchedRemainderPartPattern = @"(?<remainder>.*?)";
            
            string pattern = "^" + tagPartPattern + namePartPattern + descriptionPartPattern + unmatchedRemainderPartPattern + "$";
            Match m = new Regex(pattern).Match(fieldName);
            if (m.Success)
            {
                parts = new FieldNameParts();

                // Named groups are enumerated in pattern order, so name is already set when
                // remainder appends to it; the numbered whole-match group matches no case in the
                // switch.
                foreach (Group group in m.Groups)
                {
                    switch (group.Name)
                    {

                        case "tag":
                            if (!string.IsNullOrEmpty(group.Value))
                            { 
                                parts.Group = group.Captures[0].Value;  //If there are multiple tags, assume that the first one is the most significant.
                                foreach (Capture capture in group.Captures)
                                {
                                    parts.Tags.Add(capture.Value);
                                }
                            }
                            break;

                        case "name":
                            parts.Name = group.Value.Trim();
                            break;

                        case "desc":
                            if (!string.IsNullOrEmpty(group.Value)) { 
                                foreach (Capture capture in group.Captures)
                                {
                                    parts.Descriptions.Add(capture.Value);
                                }
                            }
                            break;

                        case "remainder":
                            if (!string.IsNullOrEmpty(group.Value))
                            {
                                parts.Name = parts.Name + " " + group.Value.Trim();
                            }
                            break;

                    }

                }

                // Names without tags are gathered under the group Other.
                if (parts.Tags.Count == 0)
                {
                    parts.Group = "Other";
                }
            }

            return parts;
        } 
    }
}
