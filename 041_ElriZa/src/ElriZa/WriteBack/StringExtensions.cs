/*
 * String helpers for dotted mapping paths such as "Matter.PartyList[2].Name". They split a path on
 * dots to pull out an object, property or table name. List segments are recognized by a trailing
 * "List[n]" and stripped to a class name with its first letter upper-cased.
 */
using System.Text.RegularExpressions;

namespace ElriZa.WriteBack
{
    public static class StringExtensions
    {
        /// <summary>
        /// Matches "List[" plus optional digits plus "]" at the end, e.g. "partyList[2]" or
        /// "partyList[]".
        /// </summary>
        private const string ListPathPattern = @"List\[\d*\]$";

        /// <summary>
        /// Needs a non-empty string; "MatterId" becomes "matterId".
        /// </summary>
        public static string ToCamelCase(this string input)
        {
            return char.ToLowerInvariant(input[0]) + input.Substring(1);
        }

        /// <summary>
        /// Text before the first dot, or the whole string if it has no dot.
        /// </summary>
        public static string GetObjectNameFromTrace(this string input)
        {
            return input.Split('.')[0];
        }
        
        /// <summary>
        /// Text after the first dot with every "List" removed; with no dot IndexOf gives -1, so the
        /// whole string is used. "Matter.PartyList" gives "Party".
        /// </summary>
        public static string GetObjectNameFromPath(this string input)
        {
            return input.Substring(input.IndexOf('.') + 1).Replace("List", string.Empty);
        }

        public static string GetPropertyName(this string input)
        {
            // Needs at least one dot, or indexing the second part throws.
            return input.Split('.')[1];
        }

        public static string GetPropertyNameFromCriticalDate(this string input)
        {
            // Returns the third dotted segment, or empty when there are fewer than three.
            var pathParts = input.Split('.');
            if (pathParts.Length >= 3)
                return pathParts[2];

            return string.Empty;
        }

        public static string ParseTableName(this string input)
        {
            var pathParts = input.Split('.');

            if (pathParts.Length > 0)
            {
                //Matter is for Matter.MatterLists[index].Property mapping values avoid the original table to be matter
                //we need to replace it with MatterLists only when the table is Matter
                if (string.Compare(pathParts[0], "matter", true) == 0)
                {
                    // "Matter.partyList[2].Name" becomes "partyList[2]", then "Party"; "Matter"
                    // alone gives empty.
                    if (pathParts.Length > 1)
                    {
                        if (IsListPath(pathParts[1]))
                            return pathParts[1].GetClassNameFromListPath();
                        else
                            return pathParts[1];
                    }
                    else
                        return string.Empty;
                }


                // For other roots, "Client.Name" gives "Client".
                if (IsListPath(pathParts[0]))
                    return pathParts[0].GetClassNameFromListPath();
                else
                    return pathParts[0];
            }

            return string.Empty;
        }

        public static string EmptyIfNull(this string input)
        {
            return input != null ? input : string.Empty;
        }
        public static bool IsListPath(this string input)
        {
            return Regex.Match(input, ListPathPattern).Success;
        }
        public static string GetClassNameFromListPath(this string input)
        {
            // "partyList[2]" becomes "party", then "Party"; a bare "List[1]" gives empty.
            var result = Regex.Replace(input, ListPathPattern, "");

            return (string.IsNullOrEmpty(result)) ? string.Empty : result.ToUpperStart();
        }

        public static string ToUpperStart(this string input)
        {
            // Null, empty or whitespace-only input gives an empty string, not an exception.
            return string.IsNullOrWhiteSpace(input) ?
                string.Empty :
                char.ToUpperInvariant(input[0]) + input.Substring(1);
        }
    }
}
