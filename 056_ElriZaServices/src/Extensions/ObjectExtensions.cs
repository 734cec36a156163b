/*
 * Turns any value into a string under a given culture. Enums, byte arrays and other arrays get
 * special forms, booleans become lowercase "true" or "false", everything else goes through
 * Convert.ToString, and null becomes an empty string.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;

namespace ElriZa.Services.Extensions
{
    public static class ObjectExtensions
    {
        public static string ConvertToString(this object? value, CultureInfo cultureInfo)
        {
            if (value == null)
                return string.Empty;

            // An enum member with an EnumMember attribute gives the attribute's Value, or the
            // member name when Value is null. Without the attribute it gives the underlying
            // number, so a member valued 2 gives "2". An undefined value has no name and falls
            // through to Convert.ToString, which also gives its number.
            if (value is Enum)
            {
                var name = Enum.GetName(value.GetType(), value);
                if (name != null)
                {
                    var field = IntrospectionExtensions.GetTypeInfo(value.GetType()).GetDeclaredField(name);
                    if (field != null)
                    {
                        var attribute = CustomAttributeExtensions.GetCustomAttribute(field, typeof(EnumMemberAttribute)) as EnumMemberAttribute;
                        if (attribute != null)
                        {
                            if (attribute.Value == null)
                                return name;
                            return attribute.Value;
                        }
                    }

                    var str = Convert.ToString(Convert.ChangeType(value, Enum.GetUnderlyingType(value.GetType()), cultureInfo));
                    if (str != null)
                        return str;
                    return string.Empty;
                }
            }
            else if (value is bool)
                return Convert.ToString((bool)value, cultureInfo).ToLowerInvariant();
            else if (value is byte[])
                return Convert.ToBase64String((byte[])value);
            else if (value.GetType().IsArray)
            {
                // OfType drops null elements, and each remaining element is converted recursively,
                // so new[]{1,2} gives "1,2".
                IEnumerable<object?> enumerable = ((Array)value).OfType<object>();
                return string.Join(",", enumerable.Select(o => ConvertToString(o, cultureInfo)));
            }

            var result = Convert.ToString(value, cultureInfo);
            if (result != null)
                return result;
            return string.Empty;
        }
    }
}
