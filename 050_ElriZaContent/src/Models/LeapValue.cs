/*
 * Resolves a single value reference: Resolve reads the text for Mapping from the ContentValues
 * dictionary picked by MappingType, applies the optional Op through PerformOperation, then cleans
 * it and applies Format through the formatter, storing the result in Value. A missing JsPath key
 * yields an empty value, while a missing key of any other mapping type throws
 * MappingNotFoundException. Equality comes in two forms: Equals compares mapping, format and
 * operation, while LeapValueEqualityComparer matches JsPath values by table, field and file order
 * and others by Mapping.
 */
#region

using System;
using System.Collections.Generic;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Evaluator.Exceptions;
using ElriZa.Content.SelriTixter;

#endregion

namespace ElriZa.Content.Models
{
    public class LeapValue : IEquatable<LeapValue>, ICloneable
    {
        public string Name { get; set; }
        public string Value { get; set; }
        public string Mapping { get; set; }
        public string DisplayName { get; set; }
        public string FieldId { get; set; }
        public string TableId { get; set; }
        public string FileOrder { get; set; }
        public string Format { get; set; }
        /// <summary>
        /// Defaults to Expression; Resolve treats it like TemplateData and Rule, reading
        /// ValueSources.
        /// </summary>
        public MappingType MappingType { get; set; } = MappingType.Expression;
        public string DataType { get; set; }
        public LeapValueOps Op { get; set; }

        /// <summary>
        /// Returns true whenever it does not throw. nameOfParent, parentType and DisplayName only
        /// build the error text: with TemplateData, parentType "Field", parent "Total" and
        /// DisplayName "Amount" it reads: Field "Total" is missing question dependency "Amount".
        /// </summary>
        public bool Resolve(string nameOfParent, string parentType, ContentValues values,
            ISelriTixter fieldFormatter, string currencySymbol)
        {
            if (MappingType == MappingType.JsPath)
            {
                if (values.MatterValues.ContainsKey(Mapping))
                {
                    Value = values.MatterValues[Mapping];
                    // JsPath values are cleaned before the operation as well as after it, while
                    // the other branches clean only in ApplyFormatting.
                    Value = fieldFormatter.CleanUpValue(Value);
                    Value = PerformOperation(Value, Op);
                    Value = ApplyFormatting(Value, fieldFormatter, currencySymbol);
                }
                else
                {
                    Value = string.Empty;
                }
            }
            else if (MappingType == MappingType.JsTemplateData)
            {
                // A null TemplateDataValues throws just like a missing key.
                if (values.TemplateDataValues != null && values.TemplateDataValues.ContainsKey(Mapping))
                {
                    Value = values.TemplateDataValues[Mapping];
                    Value = PerformOperation(Value, Op);
                    Value = ApplyFormatting(Value, fieldFormatter, currencySymbol);
                }
                else
                {
                    throw new MappingNotFoundException(parentType + " \"" + nameOfParent + "\"  is missing app data dependency \"" + DisplayName + "\".");
                }
            }
            else
            {
                if (values.ValueSources.ContainsKey(Mapping))
                {

                    Value = values.ValueSources[Mapping].Value;
                    Value = PerformOperation(Value, Op);
                    Value = ApplyFormatting(Value, fieldFormatter, currencySymbol);
                }
                else
                {
                    // Any mapping type other than TemplateData is reported as a function
                    // dependency.
                    string sourceType = MappingType == MappingType.TemplateData ? "question" : "function";
                    throw new MappingNotFoundException(parentType + " \"" + nameOfParent + "\" is missing " + sourceType + " dependency \"" + DisplayName + "\".");
                }
            }

            return true;
        }

        /// <summary>
        /// Formatting is skipped when Format is null or empty, returning just the cleaned value.
        /// </summary>
        private string ApplyFormatting(string rawValue, ISelriTixter fieldFormatter, string currencySymbol)
        {
            rawValue = fieldFormatter.CleanUpValue(rawValue);
            var value = string.IsNullOrEmpty(Format)
                ? rawValue
                : fieldFormatter.GetFormattedValue(rawValue, Format, currencySymbol);
            return value;
        }

        /// <summary>
        /// Assigns the listed properties one by one; Clone below uses MemberwiseClone and so copies
        /// every field.
        /// </summary>
        public LeapValue Copy()
        {
            var leapValue = new LeapValue();
            leapValue.Name = Name;
            leapValue.DisplayName = DisplayName;
            leapValue.FieldId = FieldId;
            leapValue.FileOrder = FileOrder;
            leapValue.Mapping = Mapping;
            leapValue.MappingType = MappingType;
            leapValue.TableId = TableId;
            leapValue.Value = Value;
            leapValue.Format = Format;
            leapValue.Op = Op;

            return leapValue;
        }

        /// <summary>
        /// When other is an Expression value, the result depends only on whether this one is
        /// Expression too, ignoring Mapping, Format and Op.
        /// </summary>
        public bool Equals(LeapValue other)
        {
            if (other == null)
                return false;

            if (other.MappingType == MappingType.Expression) return other.MappingType == MappingType;

            return other.MappingType == MappingType &&
                   other.Mapping == Mapping &&
                   other.Format == Format &&
                   other.Op == Op;
        }

        public object Clone()
        {
            var newReferenceValue = MemberwiseClone();
            return newReferenceValue;
        }

        /// <summary>
        /// Empty tests return lowercase "true" or "false". Date operations parse with
        /// DateTime.TryParse under the current culture and return one digit of the zero-padded day,
        /// month or four-digit year, or an empty string if parsing fails; for day 4, "dd" gives
        /// "04", so DayMSD returns "0" and DayLSD "4". YearMSD, YearMLSD, YearMMSD and YearLSD
        /// return the first to fourth year digits.
        /// </summary>
        public static string PerformOperation(string value, LeapValueOps op)
        {
            switch (op)
            {
                case LeapValueOps.ValueEmpty:
                    return string.IsNullOrEmpty(value).ToString().ToLower();
                case LeapValueOps.ValueNotEmpty:
                    return (!string.IsNullOrEmpty(value)).ToString().ToLower();
                case LeapValueOps.DayMSD:
                    return DateTime.TryParse(value, out var day1) ? day1.ToString("dd")[0].ToString() : string.Empty;
                case LeapValueOps.DayLSD:
                    return DateTime.TryParse(value, out var day2) ? day2.ToString("dd")[1].ToString() : string.Empty;
                case LeapValueOps.MonthMSD:
                    return DateTime.TryParse(value, out var month1) ? month1.ToString("MM")[0].ToString() : string.Empty;
                case LeapValueOps.MonthLSD:
                    return DateTime.TryParse(value, out var month2) ? month2.ToString("MM")[1].ToString() : string.Empty;
                case LeapValueOps.YearMSD:
                    return DateTime.TryParse(value, out var year1) ? year1.ToString("yyyy")[0].ToString() : string.Empty;
                case LeapValueOps.YearMLSD:
                    return DateTime.TryParse(value, out var year2) ? year2.ToString("yyyy")[1].ToString() : string.Empty;
                case LeapValueOps.YearMMSD:
                    return DateTime.TryParse(value, out var year3) ? year3.ToString("yyyy")[2].ToString() : string.Empty;
                case LeapValueOps.YearLSD:
                    return DateTime.TryParse(value, out var year4) ? year4.ToString("yyyy")[3].ToString() : string.Empty;
                // Other operations pass the value through unchanged.
                default:
                    return value;
            }
        }
    }

    /// <summary>
    /// JsPath values match on TableId, FieldId and FileOrder; other mapping types match on Mapping;
    /// different mapping types never match. Hashing uses Mapping alone.
    /// </summary>
    public class LeapValueEqualityComparer : IEqualityComparer<LeapValue>
    {
        public bool Equals(LeapValue x, LeapValue y)
        {
            if (x.MappingType == y.MappingType)
            {
                if (x.MappingType == MappingType.JsPath)
                {
                    return x.TableId == y.TableId && x.FieldId == y.FieldId && x.FileOrder == y.FileOrder;
                }
                else
                {
                    return x.Mapping == y.Mapping;
                }
            }

            return false;
        }

        public int GetHashCode(LeapValue obj)
        {
            return obj.Mapping.GetHashCode();
        }
    }
}
