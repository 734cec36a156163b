/*
 * Shows an element only when the value's text, with all spaces removed, equals the parameter's
 * text, so "Field Group" matches "FieldGroup". Both must be non-null. Converting back returns the
 * parameter for true, otherwise null.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace ElriZa.Robin.Converters
{
    public class ValueToVisibilityConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return parameter.ToString() == value.ToString().Replace(" ", string.Empty) ? Visibility.Visible : Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return (bool)value ? parameter : null;
        }
    }
}
