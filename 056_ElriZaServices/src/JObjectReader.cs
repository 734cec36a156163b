/*
 * Reads and writes top-level JSON properties as strings. Each method looks the property up by
 * exact, case-sensitive name on the given object.
 */
using Newtonsoft.Json.Linq;
using System.Linq;

namespace ElriZa.Services
{
    public class JObjectReader : IJObjectReader
    {
        public string ReadProperty(JObject tag, string propertyName)
        {
            var property = tag.Properties().SingleOrDefault(a => a.Name == propertyName);

            // A missing property returns an empty string rather than null, so callers can't tell
            // "absent" from an empty value.
            if (property?.Value == null)
            {
                return string.Empty;
            }

            // We can't cast it directly to string as this is not a string, but a JSON token
            return property.Value.ToString();
        }

        public void WriteProperty(JObject tag, string propertyName, string value)
        {
            var property = tag.Properties().SingleOrDefault(a => a.Name == propertyName);

            if (property != null)
            {
                // An existing property whose Value is null is left untouched; only a property that
                // is missing gets added.
                if (property.Value != null)
                {
                    property.Value = value;
                }
            }
            else
            {
                tag.Add(propertyName, value);
            }
        }
    }
}
