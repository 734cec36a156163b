/*
 * String helpers used across the services to interpret text from templates and data. They convert
 * text to numbers, booleans, data types and value operations, format identifiers for display, and
 * check for GUIDs, Base64 and illegal characters. The parsers differ on input they do not
 * recognise: some fall back to a default, while ToInteger and ToLeapDataType throw on null. IsGUID
 * logs errors through the shared static logger.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Services.Logging;
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace ElriZa.Services.Extensions
{
    public static class StringExtensions
    {
        private static readonly ILogger _logger;

        static StringExtensions()
        {
            _logger = LoggerFactory.Create("StringExtensions");
        }

        /// <summary>
        /// Throws on null, empty or non-integer text, for example "1.5", because int.Parse is used
        /// directly.
        /// </summary>
        public static int ToInteger(this string stringValue)
        {
            return int.Parse(stringValue);
        }

        /// <summary>
        /// Null or whitespace gives false. The listed words match in any case, for example "yes" or
        /// "Tick". Any number greater than zero gives true, so "2.5" is true while "0", "-1" and
        /// "abc" are false.
        /// </summary>
        public static bool ToBoolean(this string stringValue)
        {
            bool boolValue = false;

            if (string.IsNullOrWhiteSpace(stringValue))
            {
                return boolValue;
            }

            string toUpperString = stringValue.ToUpper();
            if (toUpperString == "TRUE" || toUpperString == "YES" || toUpperString == "Y" || toUpperString == "OK" || toUpperString == "POSITIVE" || toUpperString == "TICK")
            {
                boolValue = true;
            }
            else if (double.TryParse(stringValue, out double number))
            {
                if (number > 0)
                {
                    boolValue = true;
                }
            }
            return boolValue;
        }
        
        /// <summary>
        /// True for anything float.TryParse accepts under the current culture, including decimals
        /// and exponents such as "1e3".
        /// </summary>
        public static bool IsNumeric(this string stringValue)
        {
            return float.TryParse(stringValue, out float _);
        }
               
        /// <summary>
        /// Inserts a space at word boundaries, such as lower-to-upper case changes and letter/digit
        /// changes, then trims. For example, "FirstName" becomes "First Name" and "ABCDef" becomes
        /// "ABC Def".
        /// </summary>
        public static string ConvertToHumanReadable(this string stringValue)
        {
            return Regex.Replace(stringValue, @"(?<!(^|[A-Z0-9]))(?=[A-Z0-9])|(?<!(^|[^A-Z]))(?=[0-9])|(?<!(^|[^0-9]))(?=[A-Za-z])|(?<!^)(?=[A-Z][a-z])", " $1", RegexOptions.Compiled).Trim();
        }

        /// <summary>
        /// Accepts the 8-4-4-4-12 hex-digit layout, optionally with surrounding braces. Null or
        /// empty input returns false without running the pattern.
        /// </summary>
        public static bool IsGUID(this string stringValue)
        {
            bool valid = false;
            try
            {
                if (!string.IsNullOrEmpty(stringValue))
                {
                    var regGuid = new Regex(@"^(\{){0,1}[0-9a-fA-F]{8}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{12}(\}){0,1}$", RegexOptions.Compiled);

                    valid = regGuid.IsMatch(stringValue);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return valid;
        }

        /// <summary>
        /// Checks shape only: non-blank, a length that is a multiple of four, Base64 alphabet
        /// characters and at most two trailing "=". For example, "abcd" passes while "abc" fails on
        /// length.
        /// </summary>
        public static bool IsBase64(this string stringValue)
        {
            return !string.IsNullOrWhiteSpace(stringValue) && stringValue.Length % 4 == 0 && Regex.IsMatch(stringValue, @"^[a-zA-Z0-9\+/]*={0,2}$", RegexOptions.None);
        }

        /// <summary>
        /// Matching ignores case. "date" maps to Number as well, and any unknown name maps to
        /// String. Null input throws on ToLower.
        /// </summary>
        public static DataType ToLeapDataType(this string stringValue)
        {
            DataType type;
            switch (stringValue.ToLower())
            {
                case "number":
                case "date":
                    type = DataType.Number;
                    break;
                case "boolean":
                    type = DataType.Bool;
                    break;
                case "array":
                    type = DataType.Array;
                    break;
                case "image":
                    type = DataType.Image;
                    break;
                default:
                    type = DataType.String;
                    break;
            }
            return type;
        }

        /// <summary>
        /// Matching is case-sensitive, so "IsEmpty" gives NONE just like blank or unknown text.
        /// </summary>
        public static LeapValueOps GetOperation(this string stringValue)
        {
            LeapValueOps leapValueOps;

            if (string.IsNullOrWhiteSpace(stringValue))
            {
                leapValueOps = LeapValueOps.NONE;
            }
            else
            {
                switch (stringValue)
                {
                    case "isempty":
                        leapValueOps = LeapValueOps.isempty;
                        break;
                    case "isnotempty":
                        leapValueOps = LeapValueOps.isnotempty;
                        break;
                    case "d1":
                        leapValueOps = LeapValueOps.d1;
                        break;
                    case "d2":
                        leapValueOps = LeapValueOps.d2;
                        break;
                    case "m1":
                        leapValueOps = LeapValueOps.m1;
                        break;
                    case "m2":
                        leapValueOps = LeapValueOps.m2;
                        break;
                    case "y1":
                        leapValueOps = LeapValueOps.y1;
                        break;
                    case "y2":
                        leapValueOps = LeapValueOps.y2;
                        break;
                    case "y3":
                        leapValueOps = LeapValueOps.y3;
                        break;
                    case "y4":
                        leapValueOps = LeapValueOps.y4;
                        break;
                    default:
                        leapValueOps = LeapValueOps.NONE;
                        break;
                }
            }
            return leapValueOps;
        }

        /// <summary>
        /// Returns true when any listed character appears, and also when the input is null or
        /// whitespace, so blank text is reported the same as text with illegal characters.
        /// </summary>
        public static bool ContainsIllegalCharacters(this string stringValue)
        {
            bool valid = false;
            if (!string.IsNullOrWhiteSpace(stringValue))
            {
                var illegalChars = "{}\\<>*?/!'\":`|";

                foreach (var c in stringValue)
                {
                    if (illegalChars.Contains(c.ToString()))
                    {
                        valid = true;
                        break;
                    }
                }
            }
            else
            {
                valid = true;
            }
            return valid;
        }
    }
}
