// ElriZa.Utilities.Extensions: the string and JSON helpers the service layer (056) and its callers use
// beside those in StringExtensions.cs (placed in the lowest project all of them reference).
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Net;

namespace ElriZa.Utilities.Extensions
{
    public static class ServicesStringExtensions
    {
        /// <summary>Text that arrives as a quoted JSON string ("\"&lt;xml ...\"") as the plain string; other text as it is.</summary>
        public static string Unquote(this string value)
        {
            var trimmed = value?.Trim();
            if (trimmed != null && trimmed.Length >= 2 && trimmed[0] == '"' && trimmed[trimmed.Length - 1] == '"')
            {
                return JsonConvert.DeserializeObject<string>(trimmed);
            }
            return value;
        }

        /// <summary>Stored raw values keep tabs and line breaks as character entities (&amp;#9;, &amp;#11;); gives the characters back, a vertical tab as a line break.</summary>
        public static string DecodeLeapSpecialCharacters(this string value)
        {
            return value == null ? null : WebUtility.HtmlDecode(value).Replace("\u000B", "\n");
        }
    }

    public static class ServicesJsonExtensions
    {
        /// <summary>A calc result as JSON text (a string result keeps its quotes); null for no result.</summary>
        public static string GetValue(this JToken token)
        {
            return token?.ToString(Formatting.None);
        }
    }
}
