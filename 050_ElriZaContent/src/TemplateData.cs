/*
 * A node description with a name, an ns0 XPath, an optional raw value, and flags for arrays and
 * their attribute children.
 */
using System.Collections.Generic;

namespace ElriZa.Content
{
    public class TemplateData
    {
        public string Name { get; set; }
        public string Path { get; set; }
        public List<TemplateData> Children { get; set; }
        public string Value { get; set; }
        public bool IsArrayItemAttribute { get; set; } = false;
        public bool IsArray { get; set; } = false;
    }
}
