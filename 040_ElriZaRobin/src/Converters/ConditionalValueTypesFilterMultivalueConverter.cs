/*
 * Produces the value types a conditional entry may choose from. It takes the whole entry
 * collection in values[0] and that entry's current type in values[1]. It starts from a fresh copy
 * of five types and drops Else, IsEmpty and IsNotEmpty whenever some entry already holds that
 * type, unless it is the current entry's own type. Custom and IsNotEqualTo are always kept.
 */
using ElriZa.Robin.ConditionalFields;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Windows.Data;

namespace ElriZa.Robin.Converters
{
    public class ConditionalValueTypesFilterMultivalueConverter : IMultiValueConverter
    {
        /// <summary>
        /// This sets the order of the returned list, and it is never changed because Convert works
        /// on a copy.
        /// </summary>
        private readonly List<ConditionalValueTypes> ConditionalValueTypesList = new List<ConditionalValueTypes>()
        {
            ConditionalValueTypes.Custom,
            ConditionalValueTypes.IsNotEqualTo,
            ConditionalValueTypes.IsEmpty,
            ConditionalValueTypes.IsNotEmpty,
            ConditionalValueTypes.Else,
        };

        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            var filteredValueTypes = ConditionalValueTypesList.ToList();
            if (values != null)
            {
                var conditionalValues = values[0] as ObservableCollection<ConditionalValueModel>;
                if (conditionalValues != null)
                {
                    // A missing or unparsable current type skips all filtering and returns the
                    // full list. So does a values[0] that is not an
                    // ObservableCollection<ConditionalValueModel>.
                    if (!string.IsNullOrEmpty(values[1]?.ToString()) && Enum.TryParse(values[1].ToString(), out ConditionalValueTypes currentType))
                    {
                        if (currentType != ConditionalValueTypes.Else)
                        {
                            // Example: with the current type Custom and another entry already
                            // Else, Else is removed. If the current entry is Else itself, it keeps
                            // Else as a choice.
                            if (conditionalValues.Any(cf => cf.ConditionalValueType == ConditionalValueTypes.Else))
                            {
                                filteredValueTypes.Remove(ConditionalValueTypes.Else);
                            }
                        }

                        if (currentType != ConditionalValueTypes.IsEmpty)
                        {
                            if (conditionalValues.Any(cf => cf.ConditionalValueType == ConditionalValueTypes.IsEmpty))
                            {
                                filteredValueTypes.Remove(ConditionalValueTypes.IsEmpty);
                            }
                        }

                        if (currentType != ConditionalValueTypes.IsNotEmpty)
                        {
                            if (conditionalValues.Any(cf => cf.ConditionalValueType == ConditionalValueTypes.IsNotEmpty))
                            {
                                filteredValueTypes.Remove(ConditionalValueTypes.IsNotEmpty);
                            }
                        }
                    }
                }
            }

            return filteredValueTypes;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
