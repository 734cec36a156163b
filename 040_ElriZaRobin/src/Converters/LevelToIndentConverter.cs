/*
 * Turns a nesting level into a left margin of level times the indent size, with a right margin of
 * 10. For example, level 3 at the default of 16 gives 48.
 */
using System;
using System.Globalization;
using System.Windows;

namespace ElriZa.Robin.Converters
{
    public class LevelToIndentConverter : System.Windows.Data.IValueConverter
    {
        private double _indentSize = 16.0;

        public object Convert(object o, Type type, object parameter, CultureInfo culture)
        {
            if (parameter != null)
            {
                // A parameter overwrites the stored size, which then also applies to later calls
                // that pass none.
                _indentSize = System.Convert.ToDouble(parameter);
            }

            return new Thickness((int)o * _indentSize, 0, 10, 0);
        }

        public object ConvertBack(object o, Type type, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
