/*
 * Returns the text of an enum member's DescriptionAttribute, or the member name when it has none.
 */
using System;
using System.ComponentModel;
using System.Reflection;

namespace ElriZa.Content.Models
{
    public static class EnumExtension
    {
        public static string GetDescription(this Enum value)
        {
            Type type = value.GetType();
            string name = Enum.GetName(type, value);
            DescriptionAttribute attribute = (type.GetField(name)).GetCustomAttribute<DescriptionAttribute>();
            // A member such as Foo with [Description("Bar")] yields "Bar"; without the attribute
            // it yields "Foo".
            return attribute == null ? name : attribute.Description;
        }
    }

}
