/*
 * Maps a ConditionalValueTypes value to its localised display text, using one resource key per
 * type through LocalisationUtils. Values outside the five named types give an empty string.
 */
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.ConditionalFields;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace ElriZa.Robin.Converters
{
    public class ConditionalValueTypesToStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A null value, or a value of an unrelated type, fails on this unboxing cast rather
            // than falling to the default branch.
            switch ((ConditionalValueTypes)value)
            {
                case ConditionalValueTypes.Custom:
                    {
                        return LocalisationUtils.GetResource("conditionalValueTypes_Custom_DisplayValue");
                    }
                case ConditionalValueTypes.IsNotEqualTo:
                    {
                        return LocalisationUtils.GetResource("conditionalValueTypes_IsNotEqualTo_DisplayValue");
                    }
                    
                case ConditionalValueTypes.IsEmpty:
                    {
                        return LocalisationUtils.GetResource("conditionalValueTypes_IsEmpty_DisplayValue");
                    }
                case ConditionalValueTypes.IsNotEmpty:
                    {
                        return LocalisationUtils.GetResource("conditionalValueTypes_IsNotEmpty_DisplayValue");
                    }
                case ConditionalValueTypes.Else:
                    {
                        return LocalisationUtils.GetResource("conditionalValueTypes_Else_DisplayValue");
                    }
                // Catches numeric values cast to the enum that match none of the five cases above.
                default:
                    {
                        return string.Empty;
                    }
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // UnsetValue tells the binding engine that no value comes back, so the source property
            // keeps its value.
            return DependencyProperty.UnsetValue;
        }
    }
}
