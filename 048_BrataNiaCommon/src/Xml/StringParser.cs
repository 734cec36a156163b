/*
 * String-to-value converters, one class per target type, each implementing IStringConverter with
 * an exact-type CanConvertTo check and a Convert that calls the standard .NET Parse method.
 * XmlHelper maps target types to these instances and calls Convert with element or attribute text.
 * Non-nullable converters pass text straight to Parse, so empty or malformed text raises
 * FormatException; the nullable ones return null for blank text first.
 */
using System;
using Leap.Common.XmlHelper;

namespace BrataNia.Common.Xml
{
    internal class StringToByte : IStringConverter
    {
        /// <summary>
        /// Matches only byte exactly; byte? is a distinct Type handled by StringToNullableByte.
        /// </summary>
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(byte);
        }

        /// <summary>
        /// Out-of-range text such as "300" raises OverflowException, not FormatException.
        /// </summary>
        public object Convert(string s)
        {
            return Byte.Parse(s);
        }
    }
    internal class StringToNullableByte : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(byte?);
        }

        public object Convert(string s)
        {
            // Null, empty or whitespace-only text means no value; anything else must still parse
            // as a byte.
            if (String.IsNullOrWhiteSpace(s))
                return null;
            return byte.Parse(s);
        }
    }
    internal class StringToShort : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(short);
        }

        public object Convert(string s)
        {
            return Int16.Parse(s);
        }
    }
    internal class StringToNullableShort : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(short?);
        }

        public object Convert(string s)
        {
            if (String.IsNullOrWhiteSpace(s))
                return null;
            return Int16.Parse(s);
        }
    }
    internal class StringToBool : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(bool);
        }

        public object Convert(string s)
        {
            // bool.Parse accepts "true" or "false" in any letter case with surrounding whitespace;
            // "1" or "yes" raise FormatException.
            return bool.Parse(s);
        }
    }

    internal class StringToNullableBool : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(bool?);
        }

        public object Convert(string s)
        {
            // Only null or empty text yields null here; whitespace-only text goes to bool.Parse
            // and raises FormatException.
            if (String.IsNullOrEmpty(s))
                return null;
            return bool.Parse(s);
        }
    }

    internal class StringToDouble : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(double);
        }

        /// <summary>
        /// Double.Parse uses the current culture, so whether "1.5" or "1,5" is accepted depends on
        /// the running thread's settings; the same holds for the decimal and DateTime converters.
        /// </summary>
        public object Convert(string s)
        {
            return Double.Parse(s);
        }
    }

    internal class StringToNullableDouble : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(double?);
        }

        public object Convert(string s)
        {
            if (String.IsNullOrWhiteSpace(s))
                return null;
            return Double.Parse(s);
        }
    }

    internal class StringToNullableDecimal : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(decimal?);
        }

        public object Convert(string s)
        {
            if (String.IsNullOrWhiteSpace(s))
                return null;
            return Decimal.Parse(s);
        }
    }

    internal class StringToString : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(string);
        }

        /// <summary>
        /// Returns the text as it is, including null, empty or whitespace.
        /// </summary>
        public object Convert(string s)
        {
            return s;
        }
    }

    internal class StringToInt : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(int);
        }

        public object Convert(string s)
        {
            return Int32.Parse(s);
        }
    }

    internal class StringToInt64 : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(long);
        }

        public object Convert(string s)
        {
            return Int64.Parse(s);
        }
    }

    internal class StringToDateTime : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(DateTime);
        }

        public object Convert(string s)
        {
            return DateTime.Parse(s);
        }
    }

    internal class StringToNullableDateTime : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(DateTime?);
        }

        public object Convert(string s)
        {
            // Blank text and the all-zero date strings below return null instead of reaching
            // DateTime.Parse, which cannot represent year zero.
            if (String.IsNullOrWhiteSpace(s) ||
                s == "0000-00-00T00:00:00" ||
                s == "0-00-00T00:00:00")
                return null;
            return DateTime.Parse(s);
        }
    }

    internal class StringToTimeSpan : IStringConverter
    {
        public bool CanConvertTo(Type toType)
        {
            return toType == typeof(TimeSpan);
        }

        public object Convert(string s)
        {
            // TimeSpan.Parse expects forms like "1.02:03:04", which is 1 day, 2 hours, 3 minutes
            // and 4 seconds.
            return TimeSpan.Parse(s);
        }
    }
}
