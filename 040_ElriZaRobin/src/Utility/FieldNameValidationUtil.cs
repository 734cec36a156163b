using System.CodeDom.Compiler;

namespace ElriZa.Robin.Utility
{
    /// <summary>
    /// Checks names that end up as identifiers in calculation code and field declarations.
    /// </summary>
    public static class FieldNameValidationUtil
    {
        /// <summary>
        /// True when the name is a plain identifier: a letter or underscore first, then letters,
        /// digits or underscores (for example "Total_2"; "2Total" and "Total-2" are not).
        /// </summary>
        public static bool IsValidLanguageIndependentIdentifier(string name)
        {
            return !string.IsNullOrEmpty(name) && CodeGenerator.IsValidLanguageIndependentIdentifier(name);
        }
    }
}
