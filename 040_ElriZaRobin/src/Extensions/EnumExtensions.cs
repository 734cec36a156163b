using System;
using System.ComponentModel;
using System.Reflection;

namespace ElriZa.Robin.Extensions
{
    internal static class EnumExtensions
    {
        /// <summary>
        /// Matching is case-sensitive. A field with a DescriptionAttribute is matched only by its
        /// description, never by its name; a field without one is matched by its name.
        /// </summary>
        public static T GetValueFromDescription<T>(this string description) where T : Enum
        {
            foreach (var field in typeof(T).GetFields())
            {
                // Look for the field's description attribute
                if (Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute)) is DescriptionAttribute attribute)
                {
                    if (attribute.Description == description)
                    {
                        // The attribute was found; return the corresponding enum value
                        return (T)field.GetValue(null);
                    }
                }
                else
                {
                    // The field has no description attribute.  Does
                    // its name match the description?
                    if (field.Name == description)
                    {
                        // The enum value's name matches; return it
                        return (T)field.GetValue(null);
                    }
                }
            }

            // No match gives the enum's zero value, which callers cannot tell apart from a member
            // whose value is zero.
            return default(T);
        }
    }
}
