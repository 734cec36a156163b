using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ElriZa.Services.Utils
{
    /// <summary>
    /// Calculation parameter names are JavaScript identifiers made from a field's display name:
    /// "Client full name" gives "clientFullName"; a leading digit gets an underscore.
    /// </summary>
    public static class ParameterNaming
    {
        public static string Generate(string displayName)
        {
            if (string.IsNullOrWhiteSpace(displayName))
            {
                return string.Empty;
            }
            var words = new string(displayName.Select(c => char.IsLetterOrDigit(c) ? c : ' ').ToArray())
                .Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            var name = new StringBuilder();
            foreach (var word in words)
            {
                name.Append(name.Length == 0
                    ? char.ToLowerInvariant(word[0]) + word.Substring(1)
                    : char.ToUpperInvariant(word[0]) + word.Substring(1));
            }
            if (name.Length > 0 && char.IsDigit(name[0]))
            {
                name.Insert(0, '_');
            }
            return name.ToString();
        }

        public static string GenerateUniqueName(string displayName, List<string> otherNames)
        {
            return MakeNameUnique(Generate(displayName), otherNames);
        }

        /// <summary>
        /// Compared ignoring case; the trailing number is added or raised until there is no clash:
        /// "Item" becomes "Item1", "Item9" becomes "Item10".
        /// </summary>
        public static string MakeNameUnique(string name, List<string> otherNames)
        {
            while (otherNames != null && otherNames.Contains(name, StringComparer.OrdinalIgnoreCase))
            {
                var digits = name.Length - name.Reverse().TakeWhile(char.IsDigit).Count();
                name = digits < name.Length
                    ? name.Substring(0, digits) + (long.Parse(name.Substring(digits)) + 1)
                    : name + "1";
            }
            return name;
        }
    }
}
