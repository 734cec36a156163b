/*
 * Picks an element from the collection bound first in a multi-binding, either at a numeric index
 * or at the position a key item holds in a second, parallel list. As a markup extension it gives
 * every XAML use one lazily created shared instance.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using System.Windows.Markup;

namespace RenteFen.Client.FrontView.Helper.Converters
{
    public class ItemSelectorConverter : MarkupExtension, IMultiValueConverter
    {
        private static ItemSelectorConverter _instance;

        public object Convert(
            object[] value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            var enumerable = (IEnumerable<object>)value.FirstOrDefault();
            if (enumerable == null)
            {
                return null;
            }

            int index;
            switch (value.Length)
            {
                case 2:
                    index = System.Convert.ToInt32(value[1]);
                    break;
                case 3:
                    // With three values, lists [a, b, c] and [x, y, z] and key y give index 1, so
                    // b is returned.
                    index = ((IEnumerable<object>)value[1]).ToList().IndexOf(value[2]);
                    break;
                default:
                    throw new ArgumentException(nameof(value.Length));
            }

            // An index past the end, a negative index, or -1 from a missing key yields null rather
            // than an exception.
            return enumerable.ElementAtOrDefault(index);
        }

        public object[] ConvertBack(
            object value,
            Type[] targetType,
            object parameter,
            CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return _instance ?? (_instance = new ItemSelectorConverter());
        }
    }
}
