/*
 * Converts text into typed values, one class per target type, behind the single
 * IStringConverter.Convert method, so a table keyed by Type can pick a parser at run time. The
 * result comes back boxed as object, and the caller casts it to the requested type. Most
 * converters whose names say Nullable return null for null or whitespace input before parsing; the
 * bool one does this only for null or empty input. The others mostly pass the text straight to the
 * framework Parse method, which throws FormatException or OverflowException on bad text. Number
 * and date parsing follows the current thread culture.
 */
using System;

namespace Leap.Common.XmlHelper
{
    internal class StringToBool : IStringConverter
    {
        public object Convert(string s)
        {
            // bool.Parse accepts "true" or "false" in any letter case, with surrounding
            // whitespace, so "True" works but "1" or an empty string throws FormatException.
            return bool.Parse(s);
        }
    }

    internal class StringToNullableBool : IStringConverter
    {
        public object Convert(string s)
        {
            // Only null or empty input maps to null here; a whitespace-only value goes on to
            // bool.Parse and throws FormatException.
            if (string.IsNullOrEmpty(s))
                return null;
            return bool.Parse(s);
        }
    }

    internal class StringToDouble : IStringConverter
    {
        public object Convert(string s)
        {
            // double.Parse uses the current thread culture, so "1.5" gives 1.5 where '.' is the
            // decimal separator but is read differently, or rejected, where ',' is.
            return double.Parse(s);
        }
    }

    internal class StringToNullableDouble : IStringConverter
    {
        public object Convert(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return null;
            return double.Parse(s);
        }
    }

    internal class StringToNullableDecimal : IStringConverter
    {
        public object Convert(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return null;

            return decimal.Parse(s);
        }
    }

    internal class StringToString : IStringConverter
    {
        public object Convert(string s)
        {
            return s;
        }
    }

    internal class StringToInt : IStringConverter
    {
        public object Convert(string s)
        {
            return int.Parse(s);
        }
    }

    internal class StringToInt64 : IStringConverter
    {
        public object Convert(string s)
        {
            return Int64.Parse(s);
        }
    }

    internal class StringToDateTime : IStringConverter
    {
        public object Convert(string s)
        {
            // Blank text is rejected with ArgumentException before parsing, where the nullable
            // variant below returns null instead.
            if (string.IsNullOrWhiteSpace(s))
                throw new ArgumentException("s must not be null or empty");
            return DateTime.Parse(s);
        }
    }

    internal class StringToNullableDateTime : IStringConverter
    {
        public object Convert(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return null;

            // These two all-zero date strings name no valid calendar date, so DateTime.Parse would
            // throw on them; they are mapped to null instead.
            if (s == "0000-00-00T00:00:00" || s == "0-00-00T00:00:00")
                return null;

            return DateTime.Parse(s);
        }
    }

    internal class StringToDecimal : IStringConverter
    {
        public object Convert(string s)
        {
            return decimal.Parse(s);
        }
    }

    internal class StringToGuid : IStringConverter
    {
        public object Convert(string s)
        {
            // new Guid(s) accepts the standard textual forms, with or without hyphens and braces,
            // and throws FormatException on any other text.
            return new Guid(s);
        }
    }

    internal class StringToNullableInt64 : IStringConverter
    {
        public object Convert(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return null;

            return Int64.Parse(s);
        }
    }

    internal class StringToInt16 : IStringConverter
    {
        public object Convert(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return null;

            return Int16.Parse(s);
        }
    }

    internal class StringToNullableInt16 : IStringConverter
    {
        public object Convert(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return null;

            return Int16.Parse(s);
        }
    }

    internal class StringToNullableInt32 : IStringConverter
    {
        public object Convert(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return null;

            return Int32.Parse(s);
        }
    }

    internal class StringToNullableGuid : IStringConverter
    {
        public object Convert(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return null;

            return Guid.Parse(s);
        }
    }

    internal class StringToByte : IStringConverter
    {
        public object Convert(string s)
        {
            return byte.Parse(s);
        }
    }

    internal class StringToNullableByte : IStringConverter
    {
        public object Convert(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return null;

            return byte.Parse(s);
        }
    }

    /// <summary>
    /// A single-method contract, so that converters for different result types can share one
    /// Type-keyed table in XmlExtensions.
    /// </summary>
    internal interface IStringConverter
    {
        object Convert(string s);
    }
}
