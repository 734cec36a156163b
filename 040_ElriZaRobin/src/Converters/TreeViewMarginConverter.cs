/*
 * Indents tree rows by DocumentNodeModel level. A level above 0 gets a left margin of level times
 * 26, so level 2 gives 52. Level 0, negative levels and non-node values get 8.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using ElriZa.Robin.Model;

namespace ElriZa.Robin.Converters
{
    internal class TreeViewMarginConverter : IValueConverter
    {
        public double Length { get; set; }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is DocumentNodeModel node)
            {
                return node.Level > 0 ? new Thickness(node.Level * 26, 0, 0, 0) : new Thickness(8, 0, 0, 0);
            }
            else
            {
                return new Thickness(8, 0, 0, 0);
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return DependencyProperty.UnsetValue;
        }
    }
}
