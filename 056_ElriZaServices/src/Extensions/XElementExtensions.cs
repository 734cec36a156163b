/*
 * Converts an element's direct child elements into name/value pairs, as a dictionary or as a JSON
 * object. Each child's Value includes all of its descendant text. A repeated child name makes
 * either conversion throw.
 */
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ElriZa.Services.Extensions
{
    public static class XElementExtensions
    {
        public static IDictionary<string, string> ToDictionary ( this XElement element ) => element.Elements ().ToDictionary ( k => k.Name.ToString (), v => v.Value );

        public static JObject ToJObject(this XElement element)
        {
            JObject obj = new JObject();
            foreach(var e in element.Elements())
            {
                obj.Add(e.Name.ToString(), e.Value);
            }
            return obj;
        }
    }
}
