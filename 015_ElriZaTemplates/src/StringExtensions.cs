/*
 * Three string case helpers, each returning an empty string for null or empty input.
 */
using System;
using System.Linq;

namespace ElriZa.Templates
{
    public static class StringExtensions
    {
        /// <summary>
        /// For example, "FirstName" becomes "firstName"; every character after the first is kept as
        /// is.
        /// </summary>
        public static string ToCamelCase(this string input)
        {
            // the empty string can not have case
            if (string.IsNullOrEmpty(input))
                return string.Empty;

            // lowercase the first character of the string
            return char.ToLowerInvariant(input[0]) + input.Substring(1);
        }

        public static string ToAdvancedCamelCase(this string self)
        {
            if (string.IsNullOrEmpty(self))
                return string.Empty;

            // Split the string into words
            var pattern = "(?<=[a-z])(?=[A-Z]|[0-9])|(?<=[A-Z])(?=[A-Z][a-z]|[0-9])|[\\s\\.\\-_]";

            // Splits between a lowercase letter and a capital, between a letter and a digit, and
            // before the last capital of an acronym when a lowercase letter follows it. It also
            // splits on whitespace, dots, dashes and underscores, which are dropped. "XMLData"
            // splits into XML and Data, and because the first word is all capitals it is fully
            // lowercased, giving "xmlData". "Client_Name" gives "clientName".
            var words = System.Text.RegularExpressions.Regex.Split(self, pattern)
                .Where(w => !string.IsNullOrEmpty(w))
                .ToArray();
            // Lower Case first element
            var x = words[0];
            if (x == x.ToUpper())
                words[0] = x.ToLower();
            else
                words[0] = x.Substring(0, 1).ToLower() + x.Substring(1);
            return string.Join("", words);
        }

        public static string ToProperCase(this string str)
        {
            if (string.IsNullOrEmpty(str))
                return string.Empty;
            var first = str.Substring(0, 1);
            var last = str.Substring(1, str.Length - 1);
            // For example, "hELLO wORLD" gives "Hello world", with the case change using the
            // current culture.
            return first.ToUpper() + last.ToLower();
        }
    }
}
