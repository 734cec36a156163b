/*
 * Maps a ComparisonOperators value to its localised display text for the view. Each of the six
 * named operators looks up its own resource key through LocalisationUtils, and any other value
 * gives an empty string.
 */
using ElriZa.Content.Models;
using ElriZa.Robin.Common.Localisation;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace ElriZa.Robin.Converters
{
    public class ComparisonOperatorToStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The unboxing cast needs a boxed ComparisonOperators or its underlying number. A null
            // value, or a value of an unrelated type, throws here instead of reaching the default
            // branch.
            switch ((ComparisonOperators)value)
            {
                case ComparisonOperators.Equal:
                    {
                        return LocalisationUtils.GetResource("comparisonOperators_Equal_DisplayValue");
                    }
                case ComparisonOperators.NotEqual:
                    {
                        return LocalisationUtils.GetResource("comparisonOperators_NotEqual_DisplayValue");
                    }
                case ComparisonOperators.LessThan:
                    {
                        return LocalisationUtils.GetResource("comparisonOperators_LessThan_DisplayValue");
                    }
                case ComparisonOperators.GreaterThan:
                    {
                        return LocalisationUtils.GetResource("comparisonOperators_GreaterThan_DisplayValue");
                    }
                case ComparisonOperators.LessThanOrEqual:
                    {
                        return LocalisationUtils.GetResource("comparisonOperators_LessThanOrEqual_DisplayValue");
                    }
                case ComparisonOperators.GreaterThanOrEqual:
                    {
                        return LocalisationUtils.GetResource("comparisonOperators_GreaterThanOrEqual_DisplayValue");
                    }
                // Reached by numeric values cast to the enum that match none of the cases above.
                default:
                    {
                        return string.Empty;
                    }
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // UnsetValue tells the binding engine that no value comes back, so the source property
            // is left unchanged.
            return DependencyProperty.UnsetValue;
        }
    }
}
