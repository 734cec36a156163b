using Newtonsoft.Json.Linq;
using System.Linq;

namespace ElriZa.Services
{
    public interface IJObjectReader
    {
        /// <summary>
        /// Gets the value of the property from the Tag of the ContentControl.
        /// </summary>
        /// <param name="tag">The tag of the ContentControl.</param>
        /// <param name="propertyName">The property.</param>
        /// <returns>The value. Else returns null.</returns>
        string ReadProperty(JObject tag, string propertyName);

        /// <summary>
        /// Sets the value of the property of the existing json.
        /// If the property is missing then it adds it else updates the existing one.
        /// </summary>
        /// <param name="tag">The existing json string.</param>
        /// <param name="propertyName">The property.</param>
        /// <param name="value">The value to be set as value of the <paramref name="propertyName"/> property in <paramref name="tag"/> json.</param>
        void WriteProperty(JObject tag, string propertyName, string value);
    }
}
