/*
 * Turns a month number bound as an int or a double into its abbreviated month name, for one-way
 * WPF bindings.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace RenteFen.Client.FrontView.Helper.Converters
{
    [ValueConversion(typeof(double), typeof(string))]
    [ValueConversion(typeof(int), typeof(string))]
    public class AbbreviatedMonthNameConverter : IValueConverter
    {
        public object Convert(
            object value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            int month;
            switch (value)
            {
                case double _:
                    // Convert.ToInt32 rounds a double to the nearest integer with ties to even, so
                    // 3.7 gives 4 and 2.5 gives 2.
                    month = System.Convert.ToInt32(value);
                    break;
                case int monthNumber:
                    month = monthNumber;
                    break;
                default:
                    throw new ArgumentException(nameof(value));
            }

            // Uses invariant-culture names and ignores the culture argument; month must lie in 1
            // to 13, and 13 yields an empty string.
            return new DateTimeFormatInfo().GetAbbreviatedMonthName(month);
        }

        public object ConvertBack(
            object value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
