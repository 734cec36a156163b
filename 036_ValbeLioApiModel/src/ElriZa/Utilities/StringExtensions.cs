// ElriZa.Utilities.Extensions: the shared string and JSON helpers the ElriZa parts call (placed in the lowest
// project all of them reference).
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Globalization;
using System.Text;

namespace ElriZa.Utilities.Extensions
{
    public static class StringExtensions
    {
        /// <summary>UTF-8 text as Base64, the form custom XML parts and tags store JSON in.</summary>
        public static string Base64Encode(this string plainText) => Convert.ToBase64String(Encoding.UTF8.GetBytes(plainText));

        public static string Base64Decode(this string base64EncodedData) => Encoding.UTF8.GetString(Convert.FromBase64String(base64EncodedData));

        /// <summary>Parses JSON of the expected kind (JArray, JObject, …); false for empty or other text.</summary>
        public static bool TryParseJson<T>(this string json, out T result) where T : JToken
        {
            result = null;
            if (string.IsNullOrWhiteSpace(json)) return false;
            try { result = JToken.Parse(json) as T; }
            catch (JsonReaderException) { }
            return result != null;
        }
    }

    public static class JsonExtensions
    {
        /// <summary>A JSON value as plain text (strings unquoted, numbers invariant); objects and arrays as compact JSON.</summary>
        public static string ConvertToString(this JToken token)
        {
            if (token == null || token.Type == JTokenType.Null) return string.Empty;
            return token is JValue value ? Convert.ToString(value.Value, CultureInfo.InvariantCulture) : token.ToString(Formatting.None);
        }
    }

    public static class NumberExtensions
    {
        /// <summary>A day number with its English ordinal suffix: 1st, 2nd, 3rd, 4th, 11th, 22nd.</summary>
        public static string DisplayWithSuffix(this int num)
        {
            if (num % 100 >= 11 && num % 100 <= 13) return num + "th";
            switch (num % 10)
            {
                case 1: return num + "st";
                case 2: return num + "nd";
                case 3: return num + "rd";
                default: return num + "th";
            }
        }
    }
}
