/*
 * Decides whether a JSON schema describes a hidden field by checking for a string type that
 * carries a guid format.
 */
using Newtonsoft.Json.Schema;

namespace ElriZa.Services.Extensions
{
    public static class JSchemaExtenstions
    {
        public static bool IsHidden(this JSchema schema)
        {
            // The doc source treats hidden field as a string type with guid format
            string type = string.Empty;
            if (schema.Type != null)
            {
                type = schema.Type.ToString();
            }

            string format = string.Empty;
            if (schema.Format != null)
            {
                format = schema.Format;
            }

            // Both checks are lowercased substring tests, so a type of "String, Null" with format
            // "GUID" still counts as hidden.
            if (type.ToLower().Contains("string") && format.ToLower().Contains("guid"))
            {
                return true;
            }
            return false;
        }
    }
}
